Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Innovaphone1

    ''' <summary>
    ''' SOAP client of the PBX user service (rpc/encoded, namespace http://innovaphone.com/pbx) that
    ''' the types in Reference.vb belong to. It holds only the operations clsInnovaphoneSoap calls;
    ''' Url and Credentials are set by the caller.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="pbxSoap", [Namespace]:="http://innovaphone.com/pbx"),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(UserInfo))>  _
    Public Class pbx
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Private Const ns As String = "http://innovaphone.com/pbx"

        Public Sub New()
            MyBase.New()
            ' Basic credentials go with every request instead of after a 401 challenge.
            Me.PreAuthenticate = True
        End Sub

        ''' <summary>
        ''' Opens a session for user and application; returns the session handle, key comes back too.
        ''' </summary>
        <SoapRpcMethod(ns & "#Initialize", RequestNamespace:=ns, ResponseNamespace:=ns)>  _
        Public Function Initialize(ByVal user As String, ByVal appl As String, ByVal v As Boolean, ByVal v501 As Boolean, <Out()> ByRef key As Integer) As Integer
            Dim results() As Object = Me.Invoke("Initialize", New Object() {user, appl, v, v501})
            key = CType(results(1), Integer)
            Return CType(results(0), Integer)
        End Function

        <SoapRpcMethod(ns & "#UserInitialize", RequestNamespace:=ns, ResponseNamespace:=ns)>  _
        Public Function UserInitialize(ByVal session As Integer, ByVal user As String, ByVal xfer As Boolean) As Integer
            Dim results() As Object = Me.Invoke("UserInitialize", New Object() {session, user, xfer})
            Return CType(results(0), Integer)
        End Function

        ''' <summary>
        ''' Returns up to count users in cn order, starting at cn (that user included).
        ''' </summary>
        <SoapRpcMethod(ns & "#FindUser", RequestNamespace:=ns, ResponseNamespace:=ns)>  _
        Public Function FindUser(ByVal v501 As String, ByVal cn As String, ByVal h323 As String, ByVal e164 As String, ByVal count As Integer, ByVal nonblock As Boolean) As UserInfo()
            Dim results() As Object = Me.Invoke("FindUser", New Object() {v501, cn, h323, e164, count, nonblock})
            Return CType(results(0), UserInfo())
        End Function

        ''' <summary>
        ''' Sends an admin command (show, modify) as XML text and returns the answer text.
        ''' </summary>
        <SoapRpcMethod(ns & "#Admin", RequestNamespace:=ns, ResponseNamespace:=ns)>  _
        Public Function Admin(ByVal xml As String) As String
            Dim results() As Object = Me.Invoke("Admin", New Object() {xml})
            Return CType(results(0), String)
        End Function

        <SoapRpcMethod(ns & "#End", RequestNamespace:=ns, ResponseNamespace:=ns)>  _
        Public Sub [End](ByVal session As Integer)
            Me.Invoke("End", New Object() {session})
        End Sub
    End Class
End Namespace
