namespace DATACONNECTION
{
    /// <summary>
    /// Class representing parameter item.
    /// </summary>
    public class ParameterItem
    {
        /// <summary>
        /// Parameter definition
        /// </summary>
        protected ParameterDefinition definition_;
        public ParameterDefinition definition { get { return definition_; } }
        
        /// <summary>
        /// Get value of parameter.
        /// </summary>
        public string value { get; set; }

        /// <summary>
        /// Constructor with value definition object.
        /// </summary>
        /// <param name="definition">Value definition object.</param>
        public ParameterItem(ParameterDefinition definition)
        {
            definition_ = definition;
            // null means no value has been received. SetValues resets every item to null before
            // applying a reply.
            value = null;
        }

        /// <summary>
        /// Clone
        /// </summary>
        /// <returns></returns>
        public ParameterItem Clone()
        {
            // The definition is cloned, while the value string is shared. Strings are immutable,
            // so setting value on either item leaves the other unchanged.
            return new ParameterItem(definition_.Clone()) { value = this.value };
        }
    }
}
