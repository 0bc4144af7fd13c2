/*
 * Holds device identity read from the splicer over USB and the parameter definition tables, all in
 * static fields shared across the application. GetInformation queries the device for model name,
 * firmware version, serial number, licensed locale and an FPL model string; Is31S classifies the
 * device from those or from a name given by SetInfoUpgradeMode. DefineAllParametersFromFile must
 * run before the tables are used. It rebuilds four Hashtables of ParameterCollection keyed SPL,
 * HEAT, UTY and MEM, then fills them from the XML definition file, copying that file from the
 * application folder if it is absent. ExportXML writes the 31S and 31R tables and the version
 * attributes back to the same file.
 */
using System;
using System.Collections;
using System.IO;
using System.Xml;


namespace DATACONNECTION
{
    internal static class FsmParam
    {
        // -- Device Information
        private static string modelName_;
        public static string modelName
        {
            get { return modelName_; }
        }

        private static string modelNameFPL_;
        public static string modelNameFPL
        {
            get { return modelNameFPL_; }
        }

        private static string firmVersion_;
        public static string firmVersion
        {
            get { return firmVersion_; }
        }

        private static string serialNum_;
        public static string serialNum
        {
            get { return serialNum_; }
        }

        private static string locale_;
        public static string locale
        {
            get { return locale_; }
        }
        
        // -- Parameters Information

        private static string modelNameForUpgradeMode_ = "";

        // Table of Parameters
        public static Hashtable parametersTable31S_;
        public static Hashtable parametersTable31R_;

        public static Hashtable parametersTable41S_;
        public static Hashtable parametersTable41R_;
        
        public static Hashtable parametersTable31S
        {
            get { return parametersTable31S_; }
        }

        public static Hashtable parametersTable31R
        {
            get { return parametersTable31R_; }
        }

        public static Hashtable parametersTable41S
        {
            get { return parametersTable41S_; }
        }

        public static Hashtable parametersTable41R
        {
            get { return parametersTable41R_; }
        }
        // Version of Definition
        private static string parameterVersionOf31S_;
        private static string parameterVersionOf31R_;
        
        // -- Secret File Data
        public static byte[] SecretBytBuf;
        // -- Fluid File Data
        public static byte[] FluidBytBuf;

        /// <summary>
        /// Passing an empty string turns the override off, so Is31S goes back to checking
        /// modelName_.
        /// </summary>
        public static void SetInfoUpgradeMode(string modelNameForUpgradeMode)
        {
            modelNameForUpgradeMode_ = modelNameForUpgradeMode;
        }

        public static bool Is31S()
        {
            // A non-empty upgrade-mode name decides alone: only that exact string gives true,
            // whatever modelName_ holds.
            if (modelNameForUpgradeMode_ != "")
            {
                return (modelNameForUpgradeMode_ == "SELNODOR-GS-006");
            }
            // Otherwise each listed model name gives true, so 41S and 41R devices count too. A
            // null modelName_, or one cleared to empty, gives false.
            return ((modelName_ == "UNK") || (modelName_ == "31S") || (modelName_ == "31SI") || (modelName_ == "41S") || (modelName_ == "41R") || (modelName_ == "G3") || (modelName_ == "UNKNOWN"));
        }

        private static bool isUpdated_ = false;
        public static bool isUpdated { get { return isUpdated_; } }

        // Getting Device Information
        // 返り値：true-Error, false-Normal
        public static bool GetInformation()
        {
            string resultStr;
            string key;
            string[] recvDatas;

            FsmUSBComm.ResetConnection();

            //Version of Devise and modelName
            resultStr = FsmUSBComm.SendTextAndReceiveText("=INF|MODELNAME|FIRMVER|SERNUM|LICENSEDAREA", 1000, 0);

            // A null or empty reply is reported as an error before any device field is touched.
            if (resultStr == null || resultStr.Equals(""))
            {
                return true;
            }

            //データ分割
            recvDatas = resultStr.Split(new char[] { '|' });
            
            //データ判定(Header)
            if (recvDatas[0] != "=INF")
            {
				return true;
            }

            //モデル名取得(UNK or S-31 or S-31I or S-41 or R-41 or G-3)
            key = recvDatas[1].Split(new char[] { '=' })[0];
            // Fields are matched by position: part 1 must be MODELNAME, part 2 FIRMVER, part 3
            // SERNUM and part 4 LICENSEDAREA. A wrong key returns true but keeps the fields
            // already stored. A reply with fewer than five parts throws IndexOutOfRangeException
            // instead of returning.
            if (key == "MODELNAME")
            {
                // Only the text between the first and second '=' is kept, so MODELNAME=31S stores
                // 31S, and a value that itself contains '=' is cut at that character.
                modelName_ = recvDatas[1].Split(new char[] { '=' })[1];
            }
            else
            {
				return true;
            }

            //メーカーファームウェアバージョン取得
            key = recvDatas[2].Split(new char[] { '=' })[0];
            if (key == "FIRMVER")
            {
                firmVersion_ = recvDatas[2].Split(new char[] { '=' })[1];
            }
            else
            {
				return true;
            }
            
            //シリアル番号取得
            key = recvDatas[3].Split(new char[] { '=' })[0];
            if (key == "SERNUM")
            {
                serialNum_ = recvDatas[3].Split(new char[] { '=' })[1];
            }
            else
            {
				return true;
            }
            
            //対象可能Locale取得
            key = recvDatas[4].Split(new char[] { '=' })[0];
            if (key == "LICENSEDAREA")
            {
                locale_ = recvDatas[4].Split(new char[] { '=' })[1];
            }
            else
            {
				return true;
            }

            //Get modelName FPL, if this fails, we will not be able to send backup (for friendly message on retry)
            for (int i = 0; i < 5; i++)
            {
                // Up to five attempts, 500 ms apart, with an empty reply or none meaning retry. TrimEnd
                // with an empty array strips trailing whitespace.
                modelNameFPL_ = (FsmUSBComm.SendTextAndReceiveText("?GETDETAIL|7|0|FPL785122", 1000, 0) ?? "").TrimEnd(new char[] { });
                if (modelNameFPL_ != "")
                {
                    break;
                }
                // The pause runs only after an empty reply, so a first-try success costs no wait.
                // After five empty replies modelNameFPL_ stays empty.
                System.Threading.Thread.Sleep(500);
            }
            // Success does not depend on the FPL query: an empty modelNameFPL_ still returns
            // false.
            return false;
		}

        // Clearing Devive Information
        public static void ClearInformation()
        {
            // Only the model name is cleared; firmware, serial, locale and FPL keep their last
            // values. Is31S then returns false unless an upgrade-mode name is set.
            modelName_ = "";
        }
       
        // Initialize all parameters
        public static void Initialize()
        {
            // Table of Parameters
            parametersTable31S_ = new Hashtable();
            // Each model gets four collections under the same keys. The Identifier attribute of
            // each ParameterGroup in the XML must be one of these keys for ParseXML to find its
            // collection. Calling Initialize again discards any parsed definitions.
            parametersTable31S_["SPL"] = new ParameterCollection("31S", FsmCommand.COMMANDS_SPLICE);
            parametersTable31S_["HEAT"] = new ParameterCollection("31S", FsmCommand.COMMANDS_HEAT);
            parametersTable31S_["UTY"] = new ParameterCollection("31S", FsmCommand.COMMANDS_UTILITY);
            parametersTable31S_["MEM"] = new ParameterCollection("31S", FsmCommand.COMMANDS_MEMORY);

            parametersTable31R_ = new Hashtable();
            parametersTable31R_["SPL"] = new ParameterCollection("31R", FsmCommand.COMMANDS_SPLICE);
            parametersTable31R_["HEAT"] = new ParameterCollection("31R", FsmCommand.COMMANDS_HEAT);
            parametersTable31R_["UTY"] = new ParameterCollection("31R", FsmCommand.COMMANDS_UTILITY);
            parametersTable31R_["MEM"] = new ParameterCollection("31R", FsmCommand.COMMANDS_MEMORY);

            parametersTable41S_ = new Hashtable();
            parametersTable41S_["SPL"] = new ParameterCollection("41S", FsmCommand.COMMANDS_SPLICE);
            parametersTable41S_["HEAT"] = new ParameterCollection("41S", FsmCommand.COMMANDS_HEAT);
            parametersTable41S_["UTY"] = new ParameterCollection("41S", FsmCommand.COMMANDS_UTILITY);
            parametersTable41S_["MEM"] = new ParameterCollection("41S", FsmCommand.COMMANDS_MEMORY);

            parametersTable41R_ = new Hashtable();
            parametersTable41R_["SPL"] = new ParameterCollection("41R", FsmCommand.COMMANDS_SPLICE);
            parametersTable41R_["HEAT"] = new ParameterCollection("41R", FsmCommand.COMMANDS_HEAT);
            parametersTable41R_["UTY"] = new ParameterCollection("41R", FsmCommand.COMMANDS_UTILITY);
            parametersTable41R_["MEM"] = new ParameterCollection("41R", FsmCommand.COMMANDS_MEMORY);
        }

        public static void ResetConfig()
        {
            SecretBytBuf = null;
            FluidBytBuf = null;
        }

        public static bool ConfigCheck()
        {
            // True only when both buffers are set and each has exactly its FsmConst size.
            // ResetConfig makes this false until both are assigned again.
            if (null == SecretBytBuf ||
                null == FluidBytBuf ||
                SecretBytBuf.Length != FsmConst.DATA_SIZE_SECRET ||
                FluidBytBuf.Length != FsmConst.DATA_SIZE_FLUID)

            {
                return false;
            }

            return true;
        }

        // Defining parameters
        public static void DefineAllParametersFromFile()
        {
            // Initialize runs first so that every table key exists with an empty collection before
            // ParseXML fills it, and a reload starts from nothing.
            Initialize();

            XmlDocument xmlDoc = new XmlDocument();
            // When the working copy is missing, the file of the same name in the application
            // folder is copied in, creating FileIO.PATH first if needed.
            if (!File.Exists(XMLTag.FILE_NAME))
            {
                string orgfile = Path.Combine(FileIO.APPLICATION_DIRECTORY, Path.GetFileName(XMLTag.FILE_NAME));
                try
                {
                    if (!File.Exists(orgfile))
                    {
                        // Thrown only to reach the catch below, so a missing source file gets the
                        // same message as a failed copy.
                        throw new IOException();
                    }
                    if (!Directory.Exists(FileIO.PATH))
                    {
                        Directory.CreateDirectory(FileIO.PATH);
                    }
                    File.Copy(orgfile, XMLTag.FILE_NAME);
                }
                catch
                {
                    // On this path the tables stay as Initialize left them, with collections whose
                    // Count is 0, and isUpdated_ is not changed.
                    FsmText.ShowErrorMessage(FsmText.ERROR_FILE_CANNOT_OPEN(Path.GetFileName(XMLTag.FILE_NAME)), "Data Connection");
                    return;
                }
            }

            // The reader decodes with XMLTag.CHAR_CODE. A parse error from Load is not caught here
            // and reaches the caller.
            using (StreamReader reader = new StreamReader(new FileStream(XMLTag.FILE_NAME, FileMode.Open), XMLTag.CHAR_CODE))
            {
                xmlDoc.Load(reader);
            }

            ParseXML(xmlDoc);

            // Cleared only after the file has been loaded and parsed without an exception.
            isUpdated_ = false;
        }
        
        // Parsing XML File
        private static void ParseXML(XmlDocument document)
        {
            XmlElement root = document.DocumentElement;
            XmlNodeList paramClass = document.GetElementsByTagName("ParameterGroup");

            // Both version attributes must be on the root element. If one is missing,
            // Attributes[...] returns null and reading Value throws NullReferenceException.
            parameterVersionOf31S_ = root.Attributes["VersionS"].Value;
            parameterVersionOf31R_ = root.Attributes["VersionR"].Value;
            

            // Reading Document
            foreach (XmlElement element in paramClass)
            {
                string idfr = element.Attributes["Identifier"].Value;
                // Any Model value other than 31S, 31R or 41S goes to the 41R table. An Identifier
                // that is not a table key yields null, which throws when its ParseXML is called.
                if (element.Attributes["Model"].Value == "31S")
                {
                    ((ParameterCollection)parametersTable31S[idfr]).ParseXML(element);
                }
                else if (element.Attributes["Model"].Value == "31R")
                {
                    ((ParameterCollection)parametersTable31R[idfr]).ParseXML(element);
                }
                else if (element.Attributes["Model"].Value == "41S")
                {
                    ((ParameterCollection)parametersTable41S[idfr]).ParseXML(element);
                }
                else
                {
                    ((ParameterCollection)parametersTable41R[idfr]).ParseXML(element);
                }
            }
        }

        // Checking definition
        public static bool CheckNewDefinition(string modelName, string version)
        {
            // 31S and 41S share the S version, and only 41R uses the R version; 31R and every
            // other name return false. CompareOrdinal compares character codes, so "0102" against
            // "0101" gives true, but "10" sorts below "9".
            switch (modelName)
            {
                case "31S":
                case "41S":
                    return (String.CompareOrdinal(version, parameterVersionOf31S_) > 0);
                case "41R":
                    return (String.CompareOrdinal(version, parameterVersionOf31R_) > 0);
            }

            return false;
        }


        // Updating parameters by retrieving definition from splicer
        public static void UpdateInitialValuesFromSplicer(string modelName)
        {
            // Defining
            DefineAllParametersFromFile();
        }

        /// <summary>
        /// Writes only the 31S and 31R tables. Each group is tagged with the Model and Identifier
        /// attributes that ParseXML reads back, and the result overwrites XMLTag.FILE_NAME, the
        /// file DefineAllParametersFromFile loads.
        /// </summary>
        public static void ExportXML()
        {
            XmlDocument document = new XmlDocument();
            //Create a xml declaration.
            document.AppendChild(document.CreateXmlDeclaration("1.0", "UTF-8", null));

            //Create a root node.
            XmlElement root = document.CreateElement("ParameterDefinition");
            document.AppendChild(root);

            //Create a new xml node and add to the root node.
            XmlAttribute attribute;
            attribute = document.CreateAttribute("ModelName");
            attribute.Value = modelName;
            root.Attributes.Append(attribute);

            attribute = document.CreateAttribute("FirmwareVersion");
            attribute.Value = firmVersion;
            root.Attributes.Append(attribute);

            attribute = document.CreateAttribute("SerialNumber");
            attribute.Value = serialNum;
            root.Attributes.Append(attribute);

            attribute = document.CreateAttribute("VersionS");
            attribute.Value = parameterVersionOf31S_;
            root.Attributes.Append(attribute);

            attribute = document.CreateAttribute("VersionR");
            attribute.Value = parameterVersionOf31R_;
            root.Attributes.Append(attribute);

            XmlComment comment;
            XmlElement child;
            // Hashtable key order is not defined, so the order of groups in the file can differ
            // between runs; ParseXML finds groups by their attributes, not by position.
            foreach (string identifier in parametersTable31S.Keys)
            {
                comment = document.CreateComment(" ================================ " + identifier + " ================================ ");
                root.AppendChild(comment);

                child = ((ParameterCollection)parametersTable31S[identifier]).CreateXMLElement(document);

                attribute = document.CreateAttribute("Model");
                attribute.Value = "31S";
                child.Attributes.Append(attribute);

                attribute = document.CreateAttribute("Identifier");
                attribute.Value = identifier;
                child.Attributes.Append(attribute);
                root.AppendChild(child);
            }

            foreach (string identifier in parametersTable31R.Keys)
            {
                comment = document.CreateComment(" ================================ " + identifier + " ================================ ");
                root.AppendChild(comment);

                child = ((ParameterCollection)parametersTable31R[identifier]).CreateXMLElement(document);

                attribute = document.CreateAttribute("Model");
                attribute.Value = "31R";
                child.Attributes.Append(attribute);

                attribute = document.CreateAttribute("Identifier");
                attribute.Value = identifier;
                child.Attributes.Append(attribute);
                root.AppendChild(child);
            }

            document.Save(XMLTag.FILE_NAME);
        }
    }
}
