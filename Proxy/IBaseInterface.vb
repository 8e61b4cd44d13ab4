''' <summary>
''' What a class run through Proxy offers: a command, its progress messages and an interrupt.
''' </summary>
Public Interface IBaseInterface
    Sub ManageMessage(m As String)
    Event OnUpdate(msg As String)
    Sub Interrupt()
End Interface
