''' <summary>
''' How a request to the launcher is made (CMultidialogo.Messaggio_Invia): INTERACTIVE, the user
''' waits for the reply, which is then shown to him.
''' </summary>
Public Enum OperationMode
    INTERACTIVE = 0
End Enum
