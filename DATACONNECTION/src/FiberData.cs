/*
 * Holds one fiber's data fields and an error list; each AddErr call grows Err by one null slot and
 * increments ErrCount.
 */
using System;

namespace DATACONNECTION
{
    public class FiberData
    {
        private int errcount_;
        private string[] err_;

        public int ErrCount { get { return errcount_; } }
        public string[] Data { get; set; }
        public string[] Err  {  set { err_ = value; } get { return err_; } }
        
        public FiberData(int count)
        {
            Data = new string[count];
            Err = new string[0];
            errcount_ = 0;
        }

        public void AddErr()
        {
            Array.Resize(ref err_, ++errcount_);
        }
    }
}
