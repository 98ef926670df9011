' Declares delegate types nested in Form1 that fix the call signatures for its callbacks. These
' cover refreshing list views, client connects, disconnects and received text for several
' connection kinds, status text, sending alarm and mail notifications, and appending history
' entries.
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Für Main & ListView
    Public Delegate Sub UpdateListViewDelegate()
    Public Delegate Sub UpdateClientListViewDelegate()

    'Für ClientComm TCPserver
    Public Delegate Sub SSLClRecDelegate(ByRef Client As SecureTcpServer.ClientClass, ByVal xData As String)
    Public Delegate Sub UpdateTCstatusDelegate()
    Public Delegate Sub delClientConnected(IP As String, Port As Integer)
    Public Delegate Sub delRecData(Data As String)
    ''' <summary>
    ''' SSLCl, TC and TCS each get a matched trio of signatures: connected with IP and port,
    ''' disconnected with a reason text, and received data as a string.
    ''' </summary>
    Public Delegate Sub delClientConnectedSSLCl(IP As String, Port As Integer)
    Public Delegate Sub delClientDisConnectedSSLCl(Why As String)
    Public Delegate Sub delRecDataSSLCl(Data As String)
    Public Delegate Sub delClientConnectedTC(IP As String, Port As Integer)
    Public Delegate Sub delClientDisConnectedTC(Why As String)
    Public Delegate Sub delRecDataTC(Data As String)
    Public Delegate Sub delClientConnectedTCS(IP As String, Port As Integer)
    Public Delegate Sub delClientDisConnectedTCS(Why As String)
    Public Delegate Sub delRecDataTCS(Data As String)
    Public Delegate Sub StatusMasterDelegate(ByVal T As String)
    Public Delegate Sub SendeDiveraAlarmDelegate(EID As String, DiveraKeyAlarm As String)
    Public Delegate Sub SendeEinsatzMailDelegate(EID As String, MailTo As String, MailSubj As String, MailOpt As MailOptionen)
    Public Delegate Sub StatusUpstrAAFDelegate(ByVal T As String)
    Public Delegate Sub delUpdateHistory(str As String)
    Public Delegate Sub delUpstreamAAFUpdateHistory(str As String)
    Public Delegate Sub StatuseMonitorDelegate(ByVal T As String)


End Class
