Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins ucZalreRio as a host program does: a form on a UI thread holds the control, prt points
''' at that form, and every OnConntionStateChanged, OnEvent and OnMessage is written to Log as
''' "Kind|arg|arg|...". One UI thread and one in-process stand-in server serve the whole run.
''' </summary>
Public Class Host
    Implements IDisposable

    ''' <summary>
    ''' A hidden form whose window handle ties all UI work to the one message-loop thread; Invoke on
    ''' it runs a delegate there.
    ''' </summary>
    Private Shared s_Root As Form
    Private Shared s_Server As ArchiveServer.ArchiveServer
    Public Shared UiThread As Integer

    Public Form As Form
    Public Control As ucZalreRio
    Public ReadOnly Log As New List(Of String)
    Public EventThread As Integer

    ''' <summary>
    ''' Builds the UI thread lazily under a lock, so only one is ever made. The caller waits on
    ''' ready until s_Root and UiThread are set, so the Invoke below always finds a form with a
    ''' handle.
    ''' </summary>
    Public Shared Function Ui(Of T)(ByVal f As Func(Of T)) As T
        SyncLock GetType(Host)
            If s_Root Is Nothing Then
                Dim ready As New ManualResetEvent(False)
                Dim th As New Thread(Sub()
                                         s_Root = New Form
                                         ' Reading Handle forces the window to be created;
                                         ' Control.Invoke throws on a control whose handle does
                                         ' not exist yet.
                                         Dim h As IntPtr = s_Root.Handle
                                         UiThread = Thread.CurrentThread.ManagedThreadId
                                         ready.Set()
                                         ' Run without a form keeps the message loop alive for the
                                         ' whole run. IsBackground lets the process end without
                                         ' closing it.
                                         Application.Run()
                                     End Sub) With {.IsBackground = True}
                th.SetApartmentState(ApartmentState.STA)
                th.Start()
                ready.WaitOne()
            End If
        End SyncLock
        ' Invoke blocks until f has run on the UI thread and hands back its result.
        Return CType(s_Root.Invoke(f), T)
    End Function

    ''' <summary>The stand-in with recorders REC1 (2 cards of 4 channels) and REC2, started once.</summary>
    Public Shared ReadOnly Property Server As ArchiveServer.ArchiveServer
        Get
            SyncLock GetType(Host)
                If s_Server Is Nothing Then
                    s_Server = New ArchiveServer.ArchiveServer({"REC1=2x4", "REC2=1x2"})
                    s_Server.Start()
                End If
                Return s_Server
            End SyncLock
        End Get
    End Property

    Public Sub New(Optional ByVal connect As Boolean = True)
        Ui(Function()
               Form = New Form
               Control = New ucZalreRio
               Form.Controls.Add(Control)
               Control.prt = Form
               AddHandler Control.OnConntionStateChanged, Sub(s, n) Add("State", s, n)
               AddHandler Control.OnEvent, Sub(e, sv, c, ch, name, i, a, o) Add("Event", e, sv, c, ch, name, i, a, o)
               AddHandler Control.OnMessage, Sub(m, s) Add("Message", m, s)
               Form.Show()
               Return Form
           End Function)
        ' Connecting tests block here until Connected is logged; if it never is, the whole Log
        ' becomes the failure message.
        If connect Then
            Dim s = Server
            Control.ServerName = "localhost"
            Control.IsConnected = True
            Assert.True(WaitFor("State|Connected|0"), String.Join(vbLf, Log))
        End If
    End Sub

    Private Sub Add(ByVal ParamArray parts As Object())
        SyncLock Log
            ' Only the thread of the latest entry is kept, which RaiseRunsOnPrtsThreadOrIsDropped
            ' compares with UiThread.
            EventThread = Thread.CurrentThread.ManagedThreadId
            Log.Add(String.Join("|", parts))
        End SyncLock
    End Sub

    Public Function Has(ByVal line As String) As Boolean
        SyncLock Log
            Return Log.Contains(line)
        End SyncLock
    End Function

    ''' <summary>
    ''' Polls every 50 ms. The last check after the deadline still lets a condition met at the final
    ''' moment count.
    ''' </summary>
    Public Shared Function WaitUntil(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 15) As Boolean
        Dim deadline As DateTime = Now.AddSeconds(seconds)
        While Now < deadline
            If cond() Then Return True
            Thread.Sleep(50)
        End While
        Return cond()
    End Function

    Public Function WaitFor(ByVal line As String, Optional ByVal seconds As Integer = 15) As Boolean
        Return WaitUntil(Function() Has(line), seconds)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The control is disconnected before its form closes, so the server drops this client
        ' before the next test logs in.
        Control.IsConnected = False
        Ui(Function()
               Form.Close()
               Return Form
           End Function)
    End Sub
End Class
