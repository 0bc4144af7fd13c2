namespace DATACONNECTION { class IndexPanel {} }
