using System.IO;
using System.Runtime.CompilerServices;
using System.Text;

// The tests reach the program's internal classes (FsmParam, XMLTag...).
[assembly: InternalsVisibleTo("DataConnection31.Tests")]
[assembly: InternalsVisibleTo("DataConnection31.JobTests")]
[assembly: InternalsVisibleTo("DataConnection31.UpgradeTests")]

namespace DATACONNECTION
{
    /// <summary>
    /// パラメータ定義ファイル（ParameterDefinition.xml）のファイル名、文字コード、タグ名
    /// </summary>
    static class XMLTag
    {
        // 作業フォルダ内の定義ファイル（初回起動時に実行ファイルの横からコピー）
        public static readonly string FILE_NAME = Path.Combine(FileIO.PATH, "ParameterDefinition.xml");
        // ExportXML writes UTF-8, so the file is read back the same way.
        public static readonly Encoding CHAR_CODE = Encoding.UTF8;

        // Tags
        public const string PARAMETER = "Parameter";
        public const string ITEM = "Item";      // 選択肢（ENUM）
        public const string MODE = "Mode";      // モード別の設定

        // Attributes
        public const string IDENTIFIER = "Identifier";
        public const string TYPE = "Type";
        public const string NAME = "Name";
        public const string NAME_JAPANESE = "NameJ";
        public const string UNIT = "Unit";
        public const string MIN = "Min";
        public const string MAX = "Max";
        public const string SCALE = "Scale";    // 小数点以下の桁数
        public const string INITIAL = "Initial";
        public const string VISIBLE = "Visible";
        public const string EDITABLE = "Editable";
        public const string VALUE = "Value";
        public const string TEXT = "Text";
        public const string LOCALE = "Locale";
    }
}
