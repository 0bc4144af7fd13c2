using System;

namespace DATACONNECTION
{
    /// <summary>
    /// Sheet Data Class for Mass Splicer
    /// </summary>
    public class DataForMassSplicer
    {
        public const int INFO_DATA_COUNT = 5;
        public const int FIBER_DATA_COUNT = 7;

        private int count_;
        private FiberData[] no_;

        public int Count { get { return count_; } }

        // [0]-TableName, [1]-CoreCount, [2]-LotNo., [3]-Date, [4]-Time
        public string[] Info { get; set; }

        public FiberData[] No { get { return no_; } set { no_ = value; } }
        
        /// <summary>
        /// Construct an instance for handling sheet of Mass Splicer
        /// </summary>
        public DataForMassSplicer()
        {
            Info = new string[INFO_DATA_COUNT];
            no_ = new FiberData[0];
            count_ = 0;
        }

        #region Method
        /// <summary>
        /// index selects a fiber entry. Values of Count and above are ignored.
        /// </summary>
        public void AddError(int index)
        {
            if ( index < count_)
            {
                no_[index].AddErr();
            }
        }

        /// <summary>
        /// Every entry is replaced by a new FiberData with FIBER_DATA_COUNT fields, so earlier data
        /// and errors are discarded. A count of 0 empties the list.
        /// </summary>
        public void SetNo(int count)
        {
            count_ = count;
            Array.Resize<FiberData>(ref no_, count);

            for (int i = 0; i < count; i++)
            {
                no_[i] = new FiberData(FIBER_DATA_COUNT);
            }
        }
        #endregion
    }
}
