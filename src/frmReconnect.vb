''' <summary>
''' Shows a countdown dialog after a failed connection and records whether to retry in
''' ucZalreRio.This.Retry. Init must run before Load so the message shows the given server and
''' attempt count. Each timer tick advances a counter, and past 20 ticks the form sets Retry to True
''' and closes. Cancel, once confirmed, sets Retry to False, while Connect Now closes without
''' touching it.
''' </summary>
Public Class frmReconnect
    ''' <summary>
    ''' Defaults to the local machine name until Init supplies a server.
    ''' </summary>
    Private m_Server As String = My.Computer.Name
    Private m_Itry As Integer = 0
    Private m_icount As Integer = 0
    Private Sub btnConnectNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnectNow.Click
        Me.Close()
    End Sub

    Private Sub btnCancelConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelConnection.Click
        If MsgBox("Are you sure you want to disconnect completely from " & m_Server, MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then
            Exit Sub
        End If
        ucZalreRio.This.Retry = False
        Me.Close()
        Exit Sub

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        m_icount = m_icount + 1
        If m_icount > 20 Then
            Timer1.Enabled = False
            ucZalreRio.This.Retry = True
            Me.Close()
        End If
        ' Shows 21 minus the ticks so far, so the first tick shows 20 and the twentieth shows 1.
        Me.lblfixed.Text = " Reconnect to NorvivexCentralizer on this server After " & (20 + 1 - m_icount) & " seconds... "
    End Sub

    Private Sub frmReconnect_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_icount = 0
        Me.lblMsg.Text = "Connecting to " & m_Server & " failed in " & m_Itry.ToString & " times.!"
        Me.Timer1.Enabled = True
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
    Public Sub Init(ByVal sserver As String, ByVal it As Integer)
        m_Server = sserver
        m_Itry = it
    End Sub

End Class
