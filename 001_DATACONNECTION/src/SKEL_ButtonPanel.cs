namespace DATACONNECTION { class ButtonPanel {} }
