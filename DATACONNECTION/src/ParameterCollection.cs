/*
 * Holds one group of parameter definitions and their current values for a model, together with the
 * command strings used to read and write that group. ParseXML builds the ParameterItem array from
 * a ParameterGroup element, placing each item by its Index attribute. CreateXMLElement writes the
 * items back in array order with Index and identifier attributes, so the two round-trip. SetValues
 * parses a '|'-separated reply of identifier=value pairs into the item values, and GetModeName
 * turns one item's value into text through its definition.
 */
using System;
using System.Xml;

namespace DATACONNECTION
{
    public class ParameterCollection
    {
        private string modelName_;

        private string identifier_;
        public string identifier { get { return identifier_; } }

        private string getCommand_;
        public string getCommand { get { return getCommand_; } }

        private string setCommand_;
        public string setCommand { get { return setCommand_; } }

        private string version_;
        public string version { get { return version_; } }

        private ParameterItem[] parameters_;
        public ParameterItem[] parameters { get { return parameters_; } }

        public ParameterItem this[int index]
        {
            get { return parameters[index]; }
        }

        public int Count
        {
            get
            {
                if (parameters != null)
                {
                    return parameters.Length;
                }
                return 0;
            }
        }

        private bool isDefinitionUpdated_;
        public bool isDefinitionUpdated { get { return isDefinitionUpdated_; } }

        public ParameterCollection(string modelName, string[] commands)
        {
            modelName_ = modelName;
            // commands must hold at least three entries, in this order: identifier, get command,
            // set command.
            identifier_ = commands[0];
            getCommand_ = commands[1];
            setCommand_ = commands[2];
            isDefinitionUpdated_ = false;
        }
        
        public void ParseXML(XmlElement paramClassElement)
        {
            // Create instance for parameter
            XmlNodeList parameterElements = paramClassElement.GetElementsByTagName(XMLTag.PARAMETER);
            // The array is sized by the element count and filled by each element's Index, so the
            // indexes must run from 0 to Count-1 without repeats. A repeated index leaves a null
            // slot, and an index outside that range throws.
            this.parameters_ = new ParameterItem[parameterElements.Count];

            // Read child elements.
            foreach (XmlElement element in parameterElements)
            {
                string ident = element.Attributes[XMLTag.IDENTIFIER].Value;
                int index = int.Parse(element.Attributes["Index"].Value);

                this.parameters[index] = new ParameterItem(new ParameterDefinition(ident, element));
            }
        }

        public XmlElement CreateXMLElement(XmlDocument document)
        {
            XmlElement root = document.CreateElement("ParameterGroup");
            XmlAttribute attribute;

            // Count is 0 when ParseXML never ran, which gives an empty ParameterGroup. A null slot
            // left by ParseXML throws here.
            for (int i = 0; i < Count; i++)
            {
                ParameterDefinition definition = parameters[i].definition;

                XmlComment comment = document.CreateComment(" ================ " + definition.identifier + " ================ ");
                root.AppendChild(comment);
                
                XmlElement child = definition.CreateElement(document);
                attribute = document.CreateAttribute("Index");
                attribute.Value = i.ToString();
                child.Attributes.Append(attribute);

                attribute = document.CreateAttribute(XMLTag.IDENTIFIER);
                attribute.Value = definition.identifier;
                child.Attributes.Append(attribute);

                root.AppendChild(child);
            }

            return root;
        }

        public void SetVersion(string version)
        {
            version_ = version;
        }
        
        public bool UpdateInitialValue()
        {
            return false;
        }

        public string GetModeName(int indexOfMode)
        {
            // Positions outside the array return null instead of throwing.
            if (0 <= indexOfMode && indexOfMode <= parameters.Length - 1)
            {
                return parameters[indexOfMode].definition.ReplaceValueToText(parameters[indexOfMode].value, "MODE_DEFAULT");
            }

            return null;
        }
        
        /// <summary>
        /// Every value is reset to null first, so a parameter absent from strValue ends up null.
        /// Returns true for a null or empty string and false otherwise, even when no identifier
        /// matched.
        /// </summary>
        public virtual bool SetValues(string strValue)
        {
            for (int i = 0; i < Count; i++)
            {
                parameters[i].value = null;
            }

            if (strValue == null || strValue == "")
            {
                return true;
            }

            foreach (string result in strValue.Split(new char[] { '|' }))
            {
                // Parts without '=' are skipped. Extra pieces are joined back, so MODE=a=b gives
                // identifier MODE and value a=b. The identifier is trimmed and upper-cased and the
                // value trimmed before matching.
                if (result.IndexOf('=') >= 0)
                {
                    string[] resultSection = result.Split('=');
                    string identifier = resultSection[0].Trim();
                    string valueParam = resultSection[1];
                    if (resultSection.Length > 2)
                    {
                        for (int index = 2; index < resultSection.Length; index++)
                        {
                            valueParam = valueParam + "=" + resultSection[index];
                        }
                    }
                    for (int i = 0; i < Count; i++)
                    {
                        // Every item whose identifier matches receives the value, so if strValue
                        // repeats an identifier, the last one wins.
                        if (parameters[i].definition.identifier == identifier.ToUpper())
                        {
                            parameters[i].value = valueParam.Trim();
                        }
                    }
                }
            }
            return false;
        }
    }
}
