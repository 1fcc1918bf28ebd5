' A user control that wraps one clsASClient connection and exposes its queries and settings as
' properties and methods, each of which forwards to the client. When no client exists, these
' members return a fixed "Not Connected" text, and if the call throws they return "UnKnown".
' Events reach the control through the public Raise methods, which post the call to
' prt.BeginInvoke; the cb_ handlers then run on the thread that owns prt's window, raise the
' public events there, and for connection changes swap the control's globe image. Setting
' IsConnected throws away any existing client and builds a new one from ServerName, so ServerName
' must be set first. prt must be assigned before any Raise call. A DisConnected state, while Retry
' is on, opens the reconnect form.
Imports System.Windows.Forms

Public Class ucZalreRio

#Region "Variables Definition"

    ''' <summary>
    ''' The live connection, or Nothing when not connected; every wrapper below checks it first and
    ''' returns or throws the "Not Connected" text when it is Nothing.
    ''' </summary>
    Private m_Client As clsASClient
    ''' <summary>
    ''' Form whose UI thread receives the marshalled events. If it is still Nothing, or its window
    ''' handle does not exist yet, BeginInvoke throws inside the Raise methods, the exception is
    ''' swallowed and the event is dropped.
    ''' </summary>
    Public prt As System.Windows.Forms.Form
    ''' <summary>
    ''' Shared across all instances and set in each constructor, so with several controls it refers
    ''' to the one constructed last.
    ''' </summary>
    Public Shared [this] As ucZalreRio
    ''' <summary>
    ''' Backing field for ReconnectForm; created lazily by the property getter.
    ''' </summary>
    Dim m_ReconnectForm As frmReconnect
#End Region
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Set before InitDelegates, so the shared reference exists even if delegate setup fails.
        ucZalreRio.[this] = Me
        ' The Raise methods lock on the delegate fields that this creates, so it must run before
        ' any of them is called.
        InitDelegates()
    End Sub

#Region "Events Declarations"
    ''' <summary>
    ''' The getter builds a new frmReconnect when the field is Nothing or the previous form has been
    ''' disposed (for example, after a shown form was closed), so callers always get a usable
    ''' instance.
    ''' </summary>
    Public Property ReconnectForm() As frmReconnect
        Get

            If (m_ReconnectForm Is Nothing) OrElse (m_ReconnectForm.IsDisposed) Then
                m_ReconnectForm = New frmReconnect()
            End If
            Return m_ReconnectForm
        End Get
        Set(Value As frmReconnect)
            m_ReconnectForm = Value
        End Set

    End Property

    ''' <summary>
    ''' Raised on prt's thread by cb_OnConnectionStateChanged, and on the caller's thread when Retry
    ''' is set to False; iCount is passed on to the reconnect form.
    ''' </summary>
    Public Event OnConntionStateChanged(ByVal state As ConnectionStateType, ByVal iCount As Integer)

    ''' <summary>
    ''' The control handles its own event. The reconnect form opens only for DisConnected with Retry
    ''' still True, so the DisConnected raised by turning Retry off never opens it. Any error from
    ''' Init or Show is swallowed.
    ''' </summary>
    Private Sub ucZalreRio_OnConntionStateChanged(state As ConnectionStateType, iCount As Integer) Handles Me.OnConntionStateChanged
        If (state = ConnectionStateType.DisConnected) AndAlso (Retry) Then
            Try
                ReconnectForm.Init(ServerName, iCount)
                ReconnectForm.Show()

            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Event OnEvent(ByVal eventType As EventType, ByVal ServerName As String, ByVal nCardNum As Short, ByVal nChannelNum As Short, ByVal ChannelName As String, ByVal sInfo As String, ByVal sAdditionalInfo As String, ByVal sOthers As String)
    Public Event OnMessage(ByVal msgType As enmMsgType, ByVal sMsg As String)

#End Region

    ''' <summary>
    ''' Turns the client's connection, commands and messages off when the control is disposed.
    ''' m_Client is left assigned.
    ''' </summary>
    Private Sub ucZalreRio_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        If Not (m_Client Is Nothing) Then
            m_Client.EnableConnection = False
            m_Client.EnableCommands = False
            m_Client.EnableMsg = False
        End If
    End Sub

#Region "Public Properties"

    ''' <summary>
    ''' Read only when IsConnected is set to True, so changing it later does not affect an existing
    ''' client until IsConnected is set again.
    ''' </summary>
    Private m_sServerName As String = "LocalHost"
    Public Property ServerName() As String
        Get
            Return m_sServerName
        End Get
        Set(ByVal Value As String)
            m_sServerName = Value
        End Set
    End Property

    ''' <summary>
    ''' Never read; IsConnected reports the client's EnableConnection instead.
    ''' </summary>
    Private m_bIsConnected As Boolean = False
    Public Property IsConnected() As Boolean
        Get
            If (m_Client Is Nothing) Then
                Return False
            Else
                Return m_Client.EnableConnection
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Any existing client is switched off and released first, so setting True on a
            ' connected control replaces it with a fresh client. Setting False leaves m_Client
            ' Nothing, and every wrapper then returns "Not Connected".
            If Not (m_Client Is Nothing) Then
                m_Client.EnableConnection = False
                m_Client.EnableCommands = False
                m_Client.EnableMsg = False
                m_Client = Nothing
            End If

            If (Value) Then
                ' The client receives this control together with the current server name; all
                ' three switches are then turned on.
                m_Client = New clsASClient(m_sServerName, Me)
                m_Client.EnableConnection = True
                m_Client.EnableCommands = True
                m_Client.EnableMsg = True
            End If

        End Set
    End Property

    ''' <summary>
    ''' Defaults to True, so a disconnect shows the reconnect form unless the host turns this off.
    ''' </summary>
    Private m_bRetry As Boolean = True
    Public Property Retry() As Boolean
        Get
            Return m_bRetry
        End Get
        Set(ByVal Value As Boolean)
            m_bRetry = Value
            ' Turning retry off raises DisConnected with count 0 synchronously. Because the field
            ' is already False, the handler above does not show the form. Setting True raises
            ' nothing.
            If (Value = False) Then
                RaiseEvent OnConntionStateChanged(ConnectionStateType.DisConnected, 0)
            End If

        End Set
    End Property


    ''' <summary>
    ''' Returns the client's About text, the "Not Connected" text when there is no client, or
    ''' "UnKnown" if reading it throws.
    ''' </summary>
    Public ReadOnly Property About() As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.About
            Catch ex As Exception
                Return "UnKnown"
            End Try

        End Get
    End Property

#End Region


#Region "Methods"

    ''' <summary>
    ''' Default property, so ctl(recorder, card, channel, dtmf, reference) calls it. It returns the
    ''' client's reply string, or the same fallbacks as the other wrappers.
    ''' </summary>
    Default Public ReadOnly Property UserDTMF(ByVal sRecorder As String, _
                                        ByVal sCard As String, _
                                        ByVal sChannel As String, _
                                        ByVal sDTMF As String, _
                                        ByVal sRefrence As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.UserDTMF(sRecorder, sCard, sChannel, sDTMF, sRefrence)

            Catch ex As Exception
                Return "UnKnown"
            End Try



        End Get
    End Property
    ''' <summary>
    ''' Forwards to the client's GetVoxSensivity. Unlike the setter below, it reports failure as
    ''' text rather than an exception.
    ''' </summary>
    Public Function GetVoxSensitivity(ByVal sServer As String, _
                                      ByVal sCardid As String, _
                                      ByVal sChannelId As String) As String

        Try
            If (m_Client Is Nothing) Then
                Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

            End If
            Return m_Client.GetVoxSensivity(sServer, sCardid, sChannelId)
        Catch ex As Exception
            Return "UnKnown"
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other wrappers, this one throws: with no client it throws the "Not Connected"
    ''' text, and otherwise it throws when the reply lacks "SUCCESS" in any letter case. For
    ''' example, "Success" passes, while "Error: bad card" is thrown as the message.
    ''' </summary>
    Public Sub SetVoxSensitivity(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String, ByVal sVar As String, ByVal sAvg As String)
        Try
            If (m_Client Is Nothing) Then
                Throw New Exception("Not Connected(please speciy ServerName='yourserver' and IsConnected=true)")
            End If
            Dim sRet As String = m_Client.SetVoxSensivity(sServer, sCardid, sChannelId, sVar, sAvg)
            If (sRet.ToUpper.Contains("SUCCESS") = False) Then
                Throw New Exception(sRet)
            End If
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its original stack, so callers see the
            ' exception raised above.
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Although read-only, reading it sends the new timeout to the client and returns the reply. It
    ''' works as a command with a result, and the setting-style properties below follow the same
    ''' pattern.
    ''' </summary>
    Public ReadOnly Property SetSlienceTimeOut(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String, ByVal sSlienceTimeOut As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.SetSlienceTimeOut(sServer, sCardid, sChannelId, sSlienceTimeOut)

            Catch ex As Exception
                Return "UnKnown"
            End Try

        End Get
    End Property
    Public ReadOnly Property OnlineInfo(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.OnlineInfo(sServer, sCardid, sChannelId)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sends the mode for one channel and returns the client's reply text.
    ''' </summary>
    Public ReadOnly Property SetDisWatcher(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String, ByVal sMode As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.SetDisWatcher(sServer, sCardid, sChannelId, sMode)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lists the cards of the given server, which may differ from ServerName; the request still
    ''' goes through the one client.
    ''' </summary>
    Public ReadOnly Property CardsList(ByVal sServer As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.CardsList(sServer)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the client's AllChannelStatus for one card of the given server.
    ''' </summary>
    Public ReadOnly Property AllChannelsStatus(ByVal sServer As String, ByVal sCardNum As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.AllChannelStatus(sServer, sCardNum)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property CardSetting(ByVal sServer As String, ByVal sCardid As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.CardSetting(sServer, sCardid)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property ChannelSetting(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.ChannelSetting(sServer, sCardid, sChannelId)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    Public ReadOnly Property CardInfo(ByVal sServer As String, ByVal sCardid As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.CardInfo(sServer, sCardid)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property



    Public ReadOnly Property SetSaveMode(ByVal sServer As String, ByVal sCardid As String, ByVal sChannelId As String, ByVal sMode As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.SetSaveMode(sServer, sCardid, sChannelId, sMode)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the server-wide setting text from the client.
    ''' </summary>
    Public ReadOnly Property Setting(ByVal sServer As String) As String

        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.Setting(sServer)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get
    End Property


    ''' <summary>
    ''' From here through RINGPATTERNCOUNT, each property takes a server and a new value, passes
    ''' both to the client method of the same name and returns its reply. The fallbacks are "Not
    ''' Connected" when there is no client and "UnKnown" when the call throws.
    ''' </summary>
    Public ReadOnly Property FlashTime(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.FlashTime(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property UsbWatcher(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.UsbWatcher(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property ClearStateTimeOut(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.ClearStateTimeOut(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property CidTimeOut(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.CidTimeOut(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property MaxRecordTime(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.MaxRecordTime(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property NumberClearTimeOut(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.NumberClearTimeOut(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property OfflineDetection(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.OfflineDetection(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property Stereo(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.Stereo(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property ResetMSPTime(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.ResetMSPTime(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property REALIGHNTIME(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.REALIGHNTIME(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    Public ReadOnly Property RINGPATTERNCOUNT(ByVal sServer As String, ByVal sNewValue As String) As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.RINGPATTERNCOUNT(sServer, sNewValue)

            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property


    ''' <summary>
    ''' Takes no server argument and returns the client's status text for its servers.
    ''' </summary>
    Public ReadOnly Property ServersStatus() As String
        Get
            Try
                If (m_Client Is Nothing) Then
                    Return "Not Connected(please speciy ServerName='yourserver' and IsConnected=true)"

                End If
                Return m_Client.ServersStatus
            Catch ex As Exception
                Return "UnKnown"
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Runs on prt's thread through _dlgOnMessage and re-raises the message to the host's handlers
    ''' there.
    ''' </summary>
    Private Sub cb_OnMessage(ByVal msgType As enmMsgType, ByVal sMsg As String)

        RaiseEvent OnMessage(msgType, sMsg)
    End Sub

    ''' <summary>
    ''' Runs on prt's thread through _dlgOnEvent and passes every argument through unchanged.
    ''' </summary>
    Private Sub cb_OnEvent(ByVal eventType As EventType, ByVal ServerName As String, ByVal nCardNum As Short, ByVal nChannelNum As Short, ByVal ChannelName As String, ByVal sInfo As String, ByVal sAdditionalInfo As String, ByVal sOthers As String)

        RaiseEvent OnEvent(eventType, ServerName, nCardNum, nChannelNum, ChannelName, sInfo, sAdditionalInfo, sOthers)

    End Sub

    ''' <summary>
    ''' Every state other than Connected, including Errored and Connecting, shows the disconnected
    ''' globe. A failure loading the image is swallowed, so the event below is still raised.
    ''' </summary>
    Private Sub cb_OnConnectionStateChanged(ByVal state As ConnectionStateType, ByVal icount As Integer)
        Try
            If state = ConnectionStateType.Connected Then
                Me.BackgroundImage = My.Resources.Globe_Connected_48x48
            Else
                Me.BackgroundImage = My.Resources.Globe_Disconnect_48x48
            End If
        Catch ex As Exception

        End Try

        ' Raised after the image change, so handlers, including the control's own reconnect
        ' handler, see the updated picture.
        RaiseEvent OnConntionStateChanged(state, icount)

    End Sub

    ''' <summary>
    ''' Public entry for events from outside the UI thread. Omitted arguments default to server
    ''' "ARCHIVESERVER", card and channel -1, and empty strings. The lock serializes posts of this
    ''' event type, and because BeginInvoke returns without waiting, the lock is held only briefly.
    ''' </summary>
    Public Sub RaiseOnEvent(ByVal eventType As EventType, _
                            Optional ByVal ServerName As String = "ARCHIVESERVER", _
                            Optional ByVal nCardNum As Short = -1, _
                            Optional ByVal nChannelNum As Short = -1, _
                            Optional ByVal ChannelName As String = "", _
                            Optional ByVal sInfo As String = "", _
                            Optional ByVal sAdditionalInfo As String = "", _
                            Optional ByVal sOthers As String = "")
        SyncLock _dlgOnEvent
            Try
                prt.BeginInvoke(_dlgOnEvent, eventType, ServerName, nCardNum, nChannelNum, ChannelName, sInfo, sAdditionalInfo, sOthers)

            Catch ex As Exception

            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Same marshalling as RaiseOnEvent for messages; any failure to post is swallowed and the
    ''' message is lost.
    ''' </summary>
    Public Sub RaiseOnMessage(ByVal msgType As enmMsgType, ByVal sMsg As String)
        SyncLock _dlgOnMessage
            Try
                prt.BeginInvoke(_dlgOnMessage, msgType, sMsg)

            Catch ex As Exception

            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same marshalling for connection changes. The image swap and the reconnect form therefore run
    ''' on prt's thread, not on the caller's.
    ''' </summary>
    Public Sub RaiseOnConnectionStateChanged(ByVal state As ConnectionStateType, ByVal iCount As Integer)
        SyncLock _dlgOnConnectionStateChanged
            Try
                prt.BeginInvoke(_dlgOnConnectionStateChanged, state, iCount)
            Catch ex As Exception

            End Try
        End SyncLock
    End Sub


    ''' <summary>
    ''' Does nothing when there is no client, so a command sent while disconnected is silently
    ''' discarded.
    ''' </summary>
    Public Sub SendCommand(ByVal sMsg As String)
        If Not (m_Client Is Nothing) Then
            m_Client.SendCommand(sMsg)
        End If
    End Sub

#End Region

#Region "Background Streams Related"
    ''' <summary>
    ''' Delegate types matching the cb_ handlers, as BeginInvoke needs a delegate to post.
    ''' </summary>
    Private Delegate Sub dlgOnConnectionStateChanged(ByVal state As ConnectionStateType, ByVal iCount As Integer)
    Private Delegate Sub dlgOnEvent(ByVal eventType As EventType, ByVal ServerName As String, ByVal nCardNum As Short, ByVal nChannelNum As Short, ByVal ChannelName As String, ByVal sInfo As String, ByVal sAdditionalInfo As String, ByVal sOthers As String)
    Private Delegate Sub dlgOnMessage(ByVal msgType As enmMsgType, ByVal sMsg As String)

    Private _dlgOnMessage As dlgOnMessage
    Private _dlgOnEvent As dlgOnEvent
    Private _dlgOnConnectionStateChanged As dlgOnConnectionStateChanged
    ''' <summary>
    ''' Creates one delegate per cb_ handler. These instances double as the lock objects in the
    ''' Raise methods, and a SyncLock on Nothing throws outside their Try blocks.
    ''' </summary>
    Private Sub InitDelegates()
        Try
            _dlgOnConnectionStateChanged = New dlgOnConnectionStateChanged(AddressOf cb_OnConnectionStateChanged)
            _dlgOnEvent = New dlgOnEvent(AddressOf cb_OnEvent)
            _dlgOnMessage = New dlgOnMessage(AddressOf cb_OnMessage)
        Catch ex As Exception

        End Try
    End Sub


#End Region

End Class
''' <summary>
''' Only Connected selects the connected image, and only DisConnected can open the reconnect form;
''' the other values are passed through to handlers.
''' </summary>
Public Enum ConnectionStateType
    Connected
    DisConnected
    Errored
    Connecting
    UnKnown
End Enum
