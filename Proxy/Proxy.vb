Imports System.IO

''' <summary>
''' Runs a type of an assembly file in an AppDomain of its own. Each ManageMessage call gets a new
''' domain and instance, and the domain is unloaded when the call returns, so the assembly file is
''' not held between calls. The instance's OnUpdate is raised again as this object's OnUpdate.
''' </summary>
Public Class Proxy
    Inherits MarshalByRefObject

    Private assemblyFile As String
    Private domainName As String
    Private typeName As String
    Private running As IBaseInterface

    Public Event OnUpdate(msg As String)

    Public Sub New(assemblyFile As String, domainName As String, typeName As String)
        Me.assemblyFile = Path.GetFullPath(assemblyFile)
        Me.domainName = domainName
        Me.typeName = typeName
    End Sub

    ''' <summary>
    ''' True only while a ManageMessage call runs.
    ''' </summary>
    Public ReadOnly Property CanInterrupt As Boolean
        Get
            Return running IsNot Nothing
        End Get
    End Property

    Public Sub Interrupt()
        Dim instance As IBaseInterface = running
        If instance IsNot Nothing Then instance.Interrupt()
    End Sub

    ''' <summary>
    ''' The domain's base is the assembly's own folder, with a trailing separator, so the instance
    ''' finds the files beside it. A type or file that can't be loaded throws to the caller.
    ''' </summary>
    Public Sub ManageMessage(m As String)
        Dim setup As New AppDomainSetup()
        setup.ApplicationBase = Path.GetDirectoryName(assemblyFile) & Path.DirectorySeparatorChar
        Dim domain As AppDomain = AppDomain.CreateDomain(domainName, Nothing, setup)
        Try
            Dim instance As IBaseInterface = CType(domain.CreateInstanceFromAndUnwrap(assemblyFile, typeName), IBaseInterface)
            AddHandler instance.OnUpdate, AddressOf Update
            running = instance
            instance.ManageMessage(m)
        Finally
            running = Nothing
            AppDomain.Unload(domain)
        End Try
    End Sub

    Private Sub Update(msg As String)
        RaiseEvent OnUpdate(msg)
    End Sub
End Class
