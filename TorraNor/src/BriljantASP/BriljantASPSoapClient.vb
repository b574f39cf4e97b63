' Calls a remote SOAP operation that takes a database name, an integer id and an SQL string and
' returns a DataTable. The interface declares the WCF contract. The client class inherits
' ClientBase, so each call is forwarded through the channel WCF builds from configuration or from
' an explicit binding.
Imports System.CodeDom.Compiler
Imports System.ServiceModel

Namespace BriljantASP
<GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), ServiceContract([Namespace]:="Briljant", ConfigurationName:="BriljantASP.BriljantASPSoap")>
Public Interface BriljantASPSoap
    <OperationContract(Action:="Briljant/GetData", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
    Function GetData(ByVal strDb As String, ByVal iID As Integer, ByVal strSQL As String) As System.Data.DataTable
    ''' <summary>
    ''' Uses the same Action as GetData, so WCF treats both as one operation and this is its
    ''' task-based form.
    ''' </summary>
    <OperationContract(Action:="Briljant/GetData", ReplyAction:="*")>
    Function GetDataAsync(ByVal strDb As String, ByVal iID As Integer, ByVal strSQL As String) As System.Threading.Tasks.Task(Of System.Data.DataTable)
End Interface
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
Public Class BriljantASPSoapClient
    Inherits ClientBase(Of BriljantASPSoap)
    Implements BriljantASPSoap
    
    Public Sub New()
        MyBase.New
    End Sub
    
    ''' <summary>
    ''' The constructors differ only in where the endpoint comes from: a named configuration entry,
    ''' that entry with another address, or a binding and address given in code.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub
    
    Public Function GetData(ByVal strDb As String, ByVal iID As Integer, ByVal strSQL As String) As System.Data.DataTable Implements BriljantASPSoap.GetData
        ' Blocks until the reply arrives, and the table is returned as received.
        Return MyBase.Channel.GetData(strDb, iID, strSQL)
    End Function
    
    Public Function GetDataAsync(ByVal strDb As String, ByVal iID As Integer, ByVal strSQL As String) As System.Threading.Tasks.Task(Of System.Data.DataTable) Implements BriljantASPSoap.GetDataAsync
        Return MyBase.Channel.GetDataAsync(strDb, iID, strSQL)
    End Function
End Class
End Namespace
