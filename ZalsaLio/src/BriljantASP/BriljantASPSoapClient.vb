' Gives callers a client for a remote SOAP service that takes a database name, an ID and an SQL
' string and returns the resulting rows as a DataTable. Each constructor only chooses how
' ClientBase finds the endpoint and binding. Both operations pass their arguments unchanged to the
' channel that ClientBase opens for the service contract.
Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Threading.Tasks


Namespace BriljantASP
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class BriljantASPSoapClient
        Inherits System.ServiceModel.ClientBase(Of ZalsaLio.BriljantASP.BriljantASPSoap)
        Implements ZalsaLio.BriljantASP.BriljantASPSoap
        
        ''' <summary>
        ''' Uses the default endpoint for this contract from the application configuration.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The remoteAddress string replaces the address of the named endpoint configuration, while
        ''' that configuration's binding is kept.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file, because the binding and address are given directly.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        Public Function GetData(ByVal strDb As String, ByVal iID As Integer, ByVal strSQL As String) As System.Data.DataTable Implements ZalsaLio.BriljantASP.BriljantASPSoap.GetData
            Return MyBase.Channel.GetData(strDb, iID, strSQL)
        End Function
        
        ''' <summary>
        ''' Returns a task whose result is the DataTable from the service, so the caller need not
        ''' wait for the reply.
        ''' </summary>
        Public Function GetDataAsync(ByVal strDb As String, ByVal iID As Integer, ByVal strSQL As String) As System.Threading.Tasks.Task(Of System.Data.DataTable) Implements ZalsaLio.BriljantASP.BriljantASPSoap.GetDataAsync
            Return MyBase.Channel.GetDataAsync(strDb, iID, strSQL)
        End Function
    End Class
End Namespace
