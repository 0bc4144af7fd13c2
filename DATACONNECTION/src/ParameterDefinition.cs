using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace DATACONNECTION
{
    /// <summary>
    /// Definition of one parameter: a Parameter element of ParameterDefinition.xml, or the compact
    /// "ID|English name|Japanese name|TYPE". It converts between the splicer's command values and
    /// the texts of the grid. A Mode child (Name = the mode, e.g. the fiber or sleeve type) may
    /// override Visible, Editable and Initial for that mode.
    /// </summary>
    public class ParameterDefinition
    {
        public enum EnParamType
        {
            TYPE_CAPTION,   // 見出し行（値なし）
            TYPE_STRING,    // 文字列
            TYPE_ENUM,      // 選択肢（Item: Value=コマンド値, Text=表示）
            TYPE_NUMERAL,   // 数値（コマンド値は整数、表示は Scale 桁の小数）
            TYPE_DATE,      // 日付
        }

        // Type codes of the file, in the order of EnParamType
        private static readonly string[] TYPE_CODES = { "CAP", "STR", "ENUM", "NUM", "DATE" };

        // 日付の形式（本体コマンド／表示）
        private const string DATE_COMMAND = "yyyyMMdd";
        private const string DATE_TEXT = "yyyy/MM/dd";

        // 定義要素
        private XmlElement element_;

        private string identifier_;
        public string identifier { get { return identifier_; } }

        private EnParamType type_;
        public EnParamType type { get { return type_; } }

        /// <summary>
        /// The Japanese name while the program runs in Japanese and the definition has one.
        /// </summary>
        public string name
        {
            get
            {
                string japanese = element_.GetAttribute(XMLTag.NAME_JAPANESE);
                return (FsmText.isJapanese && japanese != "") ? japanese : element_.GetAttribute(XMLTag.NAME);
            }
        }

        public string unit { get { return element_.GetAttribute(XMLTag.UNIT); } }

        /// <summary>
        /// Limits as grid texts (the file holds them as command values).
        /// </summary>
        public string min { get { return ReplaceCommandToText(element_.GetAttribute(XMLTag.MIN), null); } }
        public string max { get { return ReplaceCommandToText(element_.GetAttribute(XMLTag.MAX), null); } }

        /// <summary>
        /// Decimal places of a numeral: the command value 25 with scale 1 is shown as 2.5.
        /// </summary>
        public int scale
        {
            get
            {
                int places;
                int.TryParse(element_.GetAttribute(XMLTag.SCALE), out places);
                return places;
            }
        }

        public ParameterDefinition(string identifier, XmlElement element)
        {
            identifier_ = identifier;
            element_ = element;
            type_ = (EnParamType)Array.IndexOf(TYPE_CODES, element.GetAttribute(XMLTag.TYPE));
        }

        /// <summary>
        /// "ID|English name|Japanese name|TYPE"
        /// </summary>
        public ParameterDefinition(string definition)
            : this(definition.Split('|')[0], CompactElement(definition.Split('|')))
        {
        }

        private static XmlElement CompactElement(string[] parts)
        {
            XmlElement element = new XmlDocument().CreateElement(XMLTag.PARAMETER);
            element.SetAttribute(XMLTag.NAME, parts[1]);
            element.SetAttribute(XMLTag.NAME_JAPANESE, parts[2]);
            element.SetAttribute(XMLTag.TYPE, parts[3]);
            return element;
        }

        // モード別の属性（なければ共通の属性）
        private string GetAttribute(string attribute, string modeName)
        {
            foreach (XmlElement mode in element_.GetElementsByTagName(XMLTag.MODE))
            {
                if (mode.GetAttribute(XMLTag.NAME) == modeName && mode.HasAttribute(attribute))
                {
                    return mode.GetAttribute(attribute);
                }
            }
            return element_.GetAttribute(attribute);
        }

        public bool IsVisible(string modeName) { return GetAttribute(XMLTag.VISIBLE, modeName) != "false"; }

        public bool IsEditable(string modeName) { return GetAttribute(XMLTag.EDITABLE, modeName) != "false"; }

        public bool IsNumeral() { return type_ == EnParamType.TYPE_NUMERAL; }

        /// <summary>
        /// Initial value of the mode, as grid text.
        /// </summary>
        public string GetInitial(string modeName)
        {
            return ReplaceCommandToText(GetAttribute(XMLTag.INITIAL, modeName), modeName);
        }

        /// <summary>
        /// Texts of the Items, in file order.
        /// </summary>
        public string[] GetValueList(string modeName)
        {
            return GetLanguageList(null);
        }

        /// <summary>
        /// Texts of the Items offered in the locale (licensed area): an Item with a Locale
        /// attribute is offered only in the locales it names, separated by spaces.
        /// </summary>
        public string[] GetLanguageList(string locale)
        {
            List<string> texts = new List<string>();
            foreach (XmlElement item in element_.GetElementsByTagName(XMLTag.ITEM))
            {
                if (locale == null || !item.HasAttribute(XMLTag.LOCALE) || Array.IndexOf(item.GetAttribute(XMLTag.LOCALE).Split(' '), locale) >= 0)
                {
                    texts.Add(TextOf(item));
                }
            }
            return texts.ToArray();
        }

        // An Item without Text shows its Value.
        private static string TextOf(XmlElement item)
        {
            return item.HasAttribute(XMLTag.TEXT) ? item.GetAttribute(XMLTag.TEXT) : item.GetAttribute(XMLTag.VALUE);
        }

        /// <summary>
        /// Item value to its text; a value that no Item has is returned unchanged.
        /// </summary>
        public string ReplaceValueToText(string value, string modeName)
        {
            foreach (XmlElement item in element_.GetElementsByTagName(XMLTag.ITEM))
            {
                if (item.GetAttribute(XMLTag.VALUE) == value) { return TextOf(item); }
            }
            return value;
        }

        /// <summary>
        /// Item text to its value; a text that no Item has is returned unchanged.
        /// </summary>
        public string ReplaceTextToValue(string text, string modeName)
        {
            foreach (XmlElement item in element_.GetElementsByTagName(XMLTag.ITEM))
            {
                if (TextOf(item) == text) { return item.GetAttribute(XMLTag.VALUE); }
            }
            return text;
        }

        /// <summary>
        /// Splicer command value to grid text by the type. A value that does not parse is returned
        /// unchanged.
        /// </summary>
        public string ReplaceCommandToText(string command, string modeName)
        {
            decimal number;
            DateTime date;
            if (type_ == EnParamType.TYPE_NUMERAL && decimal.TryParse(command, NumberStyles.Integer, CultureInfo.InvariantCulture, out number))
            {
                return (number / Power()).ToString("F" + scale);
            }
            if (type_ == EnParamType.TYPE_DATE && DateTime.TryParseExact(command, DATE_COMMAND, CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
            {
                return date.ToString(DATE_TEXT, CultureInfo.InvariantCulture);
            }
            return ReplaceValueToText(command, modeName);
        }

        /// <summary>
        /// Grid text to splicer command value by the type (the inverse of ReplaceCommandToText).
        /// </summary>
        public string ReplaceTextToCommand(string text, string modeName)
        {
            decimal number;
            DateTime date;
            if (type_ == EnParamType.TYPE_NUMERAL && decimal.TryParse(text, out number))
            {
                return Math.Round(number * Power()).ToString(CultureInfo.InvariantCulture);
            }
            if (type_ == EnParamType.TYPE_DATE && DateTime.TryParseExact(text, DATE_TEXT, CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
            {
                return date.ToString(DATE_COMMAND, CultureInfo.InvariantCulture);
            }
            return ReplaceTextToValue(text, modeName);
        }

        private decimal Power()
        {
            decimal power = 1;
            for (int i = 0; i < scale; i++) { power *= 10; }
            return power;
        }

        /// <summary>
        /// Received values (e.g. the error codes of a memory record) to their texts.
        /// </summary>
        public string[] ReceiveDataToStr(string[] values, string modeName)
        {
            return Array.ConvertAll(values, value => ReplaceValueToText(value, modeName));
        }

        /// <summary>
        /// Texts back to the values to send.
        /// </summary>
        public string[] StrToReceiveData(string[] texts, string modeName)
        {
            return Array.ConvertAll(texts, text => ReplaceTextToValue(text, modeName));
        }

        /// <summary>
        /// The copy shares the definition element, which is never changed.
        /// </summary>
        public ParameterDefinition Clone()
        {
            return (ParameterDefinition)MemberwiseClone();
        }

        /// <summary>
        /// The Parameter element for the document; ParameterCollection adds Index and Identifier.
        /// </summary>
        public XmlElement CreateElement(XmlDocument document)
        {
            return (XmlElement)document.ImportNode(element_, true);
        }
    }
}
