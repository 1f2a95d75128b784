Namespace RENTAVIK

''' <summary>
''' Type of a RENTAVIK message frame; the wire text is the name (see Frame.GetMessageType).
''' </summary>
Public Enum MessageType
    UNK = 0
    MSG
    RPY
    ANS
    NUL
    ERR
    DATAOK
End Enum

End Namespace
