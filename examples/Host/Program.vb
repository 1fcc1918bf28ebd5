' The short host program that starts the control library: a form holding ucZalreRio, with prt set
' to that form, that logs in once it is shown, prints what the control raises, and calls the
' control's members by name from lines read on standard input.
Imports System.Threading
Imports System.Windows.Forms
Imports ZalreRio

Module Program
    Private WithEvents m_Control As ucZalreRio
    Private m_Form As Form

    ''' <summary>The first argument, when given, is the archive server's name.</summary>
    Sub Main(ByVal args As String())
        m_Form = New Form With {.Text = "ZalreRio host"}
        m_Control = New ucZalreRio
        m_Form.Controls.Add(m_Control)
        m_Control.prt = m_Form
        If args.Length > 0 Then m_Control.ServerName = args(0)
        AddHandler m_Form.Shown, Sub()
                                     m_Control.IsConnected = True
                                     Dim reader As New Thread(AddressOf ReadInput) With {.IsBackground = True}
                                     reader.Start()
                                 End Sub
        Application.Run(m_Form)
    End Sub

    ''' <summary>"Member arg1 arg2 ..." calls a member and prints what comes back; "Member=value" sets a property.</summary>
    Private Sub ReadInput()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Dim w As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Try
                If w.Length = 0 Then
                ElseIf w(0).Contains("=") Then
                    Dim p As String() = line.Split(New Char() {"="c}, 2)
                    CallByName(m_Control, p(0).Trim(), CallType.Let, p(1).Trim())
                Else
                    Dim result As Object = CallByName(m_Control, w(0), CallType.Method, w.Skip(1).Cast(Of Object).ToArray())
                    If result IsNot Nothing Then Console.WriteLine(OneLine(result.ToString))
                End If
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
            End Try
            line = Console.ReadLine()
        End While
        m_Control.IsConnected = False
        m_Form.Invoke(Sub() m_Form.Close())
    End Sub

    Private Function OneLine(ByVal ParamArray parts As Object()) As String
        Return String.Join(", ", parts).Replace(vbCr, " / ").Replace(vbLf, "")
    End Function

    Private Sub m_Control_OnConntionStateChanged(ByVal state As ConnectionStateType, ByVal iCount As Integer) Handles m_Control.OnConntionStateChanged
        Console.WriteLine("OnConntionStateChanged(" & OneLine(state, iCount) & ")")
    End Sub

    Private Sub m_Control_OnEvent(ByVal eventType As EventType, ByVal ServerName As String, ByVal nCardNum As Short, ByVal nChannelNum As Short, ByVal ChannelName As String, ByVal sInfo As String, ByVal sAdditionalInfo As String, ByVal sOthers As String) Handles m_Control.OnEvent
        Console.WriteLine("OnEvent(" & OneLine(eventType, ServerName, nCardNum, nChannelNum, ChannelName, sInfo, sAdditionalInfo, sOthers) & ")")
    End Sub

    Private Sub m_Control_OnMessage(ByVal msgType As enmMsgType, ByVal sMsg As String) Handles m_Control.OnMessage
        Console.WriteLine("OnMessage(" & OneLine(msgType, sMsg) & ")")
    End Sub
End Module
