namespace DATACONNECTION { public class ParameterDefinition {} }
