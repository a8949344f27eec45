' Connects the host client's device interfaces (calendar, contacts, messaging, tasks) to a
' DeviceSrv object in a separate helper process, reached over .NET Remoting IPC; CheckClient
' starts or reconnects that process on demand before each forwarded call. Some contact actions
' instead drive the running mail application directly through COM automation and MAPI. The class
' also keeps a table of call connections, fed by DeviceEvent from the device set through
' SetProperty("DEVICE"). PostConnectionEvent merges each update into that table,
' SetActiveConnection recomputes the ringing/held/connected/active Ids, and AddCallActions
' attaches the allowed call actions before the packet is raised as DeviceEvent. Events share one
' EventNo counter and carry this device's Id as AccountId unless they already name one.
Option Explicit On

Imports System.Threading
Imports UCClient.dbPacket
Imports UCClient.Common
Imports devOutlookSrv
Imports UCClient

Public Class Device
  Implements UCClient.Interfaces.IDevice
  Implements UCClient.Interfaces.IDeviceCalendar
  Implements UCClient.Interfaces.IDeviceContacts
  Implements UCClient.Interfaces.IDeviceMessaging
  Implements UCClient.Interfaces.IDeviceTasks

  ''' <summary>
  ''' Assigned through SetProperty("DEVICE"). Because it is declared WithEvents, each assignment
  ''' moves the DeviceEvent handler to the new object, and that object's connection events are what
  ''' fill the Connections table.
  ''' </summary>
  Private WithEvents m_DevUc As UCClient.Interfaces.IDeviceAll = Nothing
  Protected m_Error As String
  Protected m_Id As String = ""
  ''' <summary>
  ''' Last state posted by PostStateEvent, which stores it in upper case. A repeat of the same state
  ''' is dropped there without an event.
  ''' </summary>
  Protected m_State As String = "INITIALIZING"
  Protected m_AgentState As String = "INITIALIZING"
  Protected m_UserState As String = "ONLINE"
  Protected m_Availability As String = "UNKNOWN"
  Protected m_AvailabilityUntil As DateTime = DateTime.MinValue
  Protected Friend m_Config As New UCClient.dbPacket("Configuration")
  Protected m_Ready As Boolean = False
  Protected m_ConfigChanged As Boolean = False
  Protected m_Log As New UCClient.dbPacket("Log")
  Protected m_Capabilities As New UCClient.dbPacket("Capabilities")
  Protected m_Location As New UCClient.dbPacket("Location")
  Protected m_Intersite As String = ""
  ''' <summary>
  ''' Shared by every Post* method except PostPendingEvent, so all those events number in one
  ''' sequence. It counts 1 to 100000 and then starts again at 1.
  ''' </summary>
  Private EventNo As Integer = 0
  Private m_Disabled As Boolean = False
  ''' <summary>
  ''' While False, an ONHOOK state passed to PostStateEvent removes every connection from the table.
  ''' </summary>
  Private m_MultiDev As Boolean = False
  ''' <summary>
  ''' These four hold connection Ids (cx.Id), not host ids. SetActiveConnection recomputes all four
  ''' together, and AddCallActions reads them to build the Actions header and the held-call options.
  ''' </summary>
  Private m_ActiveConnectionId As String = ""
  Private m_RingingConnectionId As String = ""
  Private m_HeldConnectionId As String = ""
  Private m_ConnectedConnectionId As String = ""
  Private m_LastMeetingId As String = ""
  Private m_Meeting As New UCClient.dbPacket
  ''' <summary>
  ''' Slot 0 stays Nothing. Connections live at 1..UBound, and cleared slots hold an empty
  ''' Connection until reused. Access goes through SyncLock on syncConnections, which stays the
  ''' same object when ReDim replaces the array.
  ''' </summary>
  Private Connections(0) As Connection

  ''' <summary>
  ''' PostConnectionEvent compares this with 6. At the default of 6, a changed contact of class CI
  ''' or CU leaves its search flag False, while any other class sets it True.
  ''' </summary>
  Private m_MinSearchLen As Integer = 6
  Friend m_Branding As UCClient.Interfaces.IBranding = Nothing
  Friend m_Branding2 As UCClient.Interfaces.IBranding = Nothing
  Friend m_DevTelephony As UCClient.Interfaces.IDeviceTelephony = Nothing

  Public Event DeviceEvent(Vars As UCClient.dbPacket) Implements UCClient.Interfaces.IDevice.DeviceEvent
  Public Event PendingEvent(Result As UCClient.dbResult) Implements UCClient.Interfaces.IDevice.PendingEvent
  ''' <summary>
  ''' Every DeviceEvent and PendingEvent is raised under this lock, so subscribers receive one event
  ''' at a time even when several threads post.
  ''' </summary>
  Private syncDeviceEvent As New Object()
  ''' <summary>
  ''' Guards Connections and every slot in it. Methods that read or change the table take this lock
  ''' first.
  ''' </summary>
  Private syncConnections As New Object()
  Private Index As Integer
  Private CacheState As String

  Public Property Id As String Implements UCClient.Interfaces.IDevice.Id
    Get
      Return m_Id
    End Get
    Set(Value As String)
      m_Id = Value
    End Set
  End Property

  Public Property Disabled As Boolean Implements UCClient.Interfaces.IDevice.Disabled
    Get
      Return m_Disabled
    End Get
    Set(Value As Boolean)
      m_Disabled = Value
    End Set
  End Property

  Public ReadOnly Property ActiveConnectionId As String
    Get
      Return m_ActiveConnectionId
    End Get
  End Property

  Public ReadOnly Property RingingConnectionId As String
    Get
      Return m_RingingConnectionId
    End Get
  End Property

  Public ReadOnly Property HeldConnectionId As String
    Get
      Return m_HeldConnectionId
    End Get
  End Property

  Public ReadOnly Property ConnectedConnectionId As String
    Get
      Return m_ConnectedConnectionId
    End Get
  End Property

  ''' <summary>
  ''' Searches by Id only. State starts empty, so a connection in any state matches. ConnectionId is
  ''' passed by value here, so the normalized Id does not reach the caller.
  ''' </summary>
  Public Function GetConnection(ConnectionId As String) As Connection
    Dim State As String = ""
    Return GetConnection(ConnectionId, State)
  End Function

  ''' <summary>
  ''' Two modes. A non-empty ConnectionId must equal a stored Id. An empty ConnectionId selects the
  ''' first connection whose State appears in the comma list given in State, or the first connection
  ''' of all when State is empty. On success both ByRef arguments are overwritten with the found
  ''' connection's Id and State. The result is a new Connection built from a clone of the stored
  ''' entry, with an Actions subpacket added.
  ''' </summary>
  Public Function GetConnection(ByRef ConnectionId As String, ByRef State As String) As Connection
    ' Prologue used by most procedures here: execution jumps to EndProc. A later runtime error
    ' goes to Err_, which reports it to DealError with the procedure name and resumes at the next
    ' statement. So these methods continue past a failing line instead of throwing to the caller.
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ GetConnection")
    Resume Next
EndProc:
    ' "*" is the wildcard for "any connection" and takes the empty-Id path below.
    If ConnectionId = "*" Then ConnectionId = ""
    Dim Connection As UCClient.dbPacket
    Dim ConnectionGuid As Guid
    ' A 32-character Id is parsed as a GUID written without hyphens and replaced by the hyphenated
    ' text that Guid.ToString gives. Callers can then pass either spelling of the same GUID.
    If Len(ConnectionId) = 32 Then
      If Guid.TryParse(ConnectionId, ConnectionGuid) Then ConnectionId = ConnectionGuid.ToString
    End If
    ' SyncLock is built on Monitor, which the owning thread may enter again. That lets
    ' AddCallActions call GetConnection while this lock is already held.
    SyncLock syncConnections
      For Each cx In Connections
        If cx IsNot Nothing Then
          If Len(cx.Id) > 0 Then
            If cx.Id = ConnectionId Then
              ConnectionId = cx.Id
              State = cx.Value("State")
              Connection = cx.Clone
              ' Only the clone receives the Actions subpacket. The stored entry stays without it.
              AddCallActions(Connection)
              Return New Connection(Connection)
            ElseIf Len(ConnectionId) = 0 Then
              If InStr(State & ",", cx.Value("State") & ",", CompareMethod.Text) Or Len(State) = 0 Then
                ConnectionId = cx.Id
                State = cx.Value("State")
                Connection = cx.Clone
                AddCallActions(Connection)
                Return New Connection(Connection)
              End If
            End If
          End If
        End If
      Next
    End SyncLock
    Return Nothing
  End Function

  ''' <summary>
  ''' Matches the HostId value, the key the host device uses and PostConnectionEvent indexes by,
  ''' rather than the Id this class assigns. Only the first match is returned.
  ''' </summary>
  Public Function GetConnectionFromHostId(HostId As String) As Connection
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ GetConnectionFromHostId")
    Resume Next
EndProc:
    Dim Connection As UCClient.dbPacket

    SyncLock syncConnections
      For Each cx In Connections
        If cx IsNot Nothing Then
          If Len(cx.Id) > 0 Then
            If cx.Value("HostId") = HostId Then
              HostId = cx.Id
              Connection = cx.Clone
              AddCallActions(Connection)
              Return New Connection(Connection)
            End If
          End If
        End If
      Next
    End SyncLock
    Return New UCClient.dbPacket
  End Function

  ''' <summary>
  ''' Stores the configuration and derives the device Id from it. Initialize calls it before
  ''' contacting the helper server, so the Id is set even when the server cannot be reached.
  ''' </summary>
  Friend Function InitializeBase(Config As UCClient.dbPacket) As UCClient.dbResult
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ InitializeBase")
    Resume Next
EndProc:

    If Not m_Config Is Nothing Then
      ' An identical configuration returns SUCCESS at once. m_ConfigChanged is not set and nothing
      ' is logged.
      If m_Config.Equals(Config) Then
        Return New UCClient.dbResult("SUCCESS")
      End If
    End If

    m_Config = Config
    m_ConfigChanged = True

    ' A missing or invalid configuration is replaced by an empty "Configuration" packet, so later
    ' Value reads always have an object to work on.
    If m_Config Is Nothing OrElse Not m_Config.Valid Then
      m_Config = New UCClient.dbPacket("Configuration")
    End If

    ' The Id comes from the configuration's "Id" value. When that is absent, a new GUID string
    ' from GetGuid is used. GetProperty("CONFIGURATION") writes it back into the packet.
    m_Id = m_Config.Value("Id", GetGuid(False))
    AppendLog("Initializing")

    Return New UCClient.dbResult("SUCCESS")

  End Function

  ''' <summary>
  ''' iIndex is the 1-based position among slots that hold a connection, not the array slot.
  ''' Example: slot 1 cleared, slot 2 holds A, slot 3 holds B; then iIndex 2 returns B. Out-of-range
  ''' positions return Nothing.
  ''' </summary>
  Public Function GetConnection(ByRef iIndex As Integer) As Connection
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ GetConnection (Index)")
    Resume Next
EndProc:
    Dim Connection As UCClient.dbPacket
    Dim iCx As Integer
    SyncLock syncConnections
      For Each cx In Connections
        If cx IsNot Nothing Then
          If Len(cx.Id) > 0 Then
            ' Only slots with a non-empty Id are counted, which matches ConnectionsCount and
            ' ConnectionIndex.
            iCx += 1
            If iCx = iIndex Then
              Connection = cx.Clone
              AddCallActions(Connection)
              Return New Connection(Connection)
            End If
          End If
        End If
      Next
    End SyncLock
    Return Nothing
  End Function

  ''' <summary>
  ''' Cleared slots keep the array length but have an empty Id, so they are not counted. The result
  ''' is the upper bound for GetConnection(iIndex).
  ''' </summary>
  Public ReadOnly Property ConnectionsCount As Integer
    Get
      On Error GoTo Err_
      GoTo EndProc
Err_:
      DealError(Err.Description & " @ ConnectionsCount")
      Resume Next
EndProc:
      Dim iCx As Integer = 0
      SyncLock syncConnections
        For Each cx In Connections
          If cx IsNot Nothing Then
            If Len(cx.Id) > 0 Then
              iCx += 1
            End If
          End If
        Next
      End SyncLock
      Return iCx
    End Get
  End Property

  ''' <summary>
  ''' Inverse of GetConnection(iIndex): returns the 1-based position of the connection with Id sId,
  ''' counting only occupied slots, or 0 when no connection has that Id.
  ''' </summary>
  Default Public ReadOnly Property ConnectionIndex(sId As String) As Integer
    Get
      On Error GoTo Err_
      GoTo EndProc
Err_:
      DealError(Err.Description & " @ ConnectionIndex")
      Resume Next
EndProc:
      Dim iCx As Integer = 0
      SyncLock syncConnections
        For Each cx In Connections
          If cx Is Nothing Then Continue For
          If Len(cx.Id) > 0 Then
            iCx += 1
            If cx.Id = sId Then
              Return iCx
            End If
          End If
        Next
      End SyncLock
      Return 0
    End Get
  End Property

  ''' <summary>
  ''' Raises a DeviceEvent whose Event is "Private". The real event name goes in Private\Event. A
  ''' packet created here is named "Packet".
  ''' </summary>
  Private Sub PostPrivateEvent(sEvent As String, Optional Vars As UCClient.dbPacket = Nothing)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ PostPrivateEvent")
    Resume Next
EndProc:
    If Vars Is Nothing Then Vars = New UCClient.dbPacket("Packet")
    ' Wrap example: after event 100000 the next number is 1, not 100001.
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = "Private"
    Vars.Value("Private\Event") = sEvent
    ' AccountId is filled in only when the packet does not already carry one. Packets that name
    ' another account keep it.
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)
  End Sub

  ''' <summary>
  ''' Generic event with the given Event name. The EventNo and AccountId rules match
  ''' PostPrivateEvent.
  ''' </summary>
  Friend Sub PostEvent(sEvent As String, Optional Vars As UCClient.dbPacket = Nothing)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ PostEvent")
    Resume Next
EndProc:
    If Vars Is Nothing Then Vars = New UCClient.dbPacket
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = sEvent
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)
  End Sub

  ''' <summary>
  ''' Logs the error and raises an "ERROR" DeviceEvent carrying the text in Text.
  ''' </summary>
  Friend Sub PostEventError(sError As String)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ PostEventError")
    Resume Next
EndProc:
    Dim Vars As New UCClient.dbPacket

    ' The message passes through QT, with the application name, before it is both logged and sent.
    ' The log line is prefixed with QT("Error:").
    sError = QT(sError, False, ApplicationName)
    AppendLog(QT("Error:") & " " & sError)

    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = "ERROR"
    Vars.Value("Text") = sError
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)

  End Sub

  ''' <summary>
  ''' Same shape as PostEventError with Event "INFO". Here the text is logged and sent as given,
  ''' without passing through QT.
  ''' </summary>
  Friend Sub PostEventInfo(sInfo As String)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ PostEventInfo")
    Resume Next
EndProc:
    Dim Vars As New UCClient.dbPacket

    AppendLog(QT("Information:") & " " & sInfo)

    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = "INFO"
    Vars.Value("Text") = sInfo
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)

  End Sub

  ''' <summary>
  ''' Raises STATEUPDATE only when the uppercased state differs from m_State. An ONHOOK state also
  ''' clears the connection table first.
  ''' </summary>
  Protected Sub PostStateEvent(sDeviceState As String, Optional sAvailability As String = "")
    ' <packet>
    '   <event>STATEUPDATE</event>
    '   <state></state>
    ' </packet>
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ PostStateEvent")
    Resume Next
EndProc:
    ' Example: with m_State "ONLINE", a call with "online" returns here and raises nothing, even
    ' if sAvailability changed.
    If m_State = UCase(sDeviceState) Then Return

    Dim Vars As New UCClient.dbPacket("Packet")
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = "STATEUPDATE"
    m_State = UCase(sDeviceState)
    Vars.Value("State") = m_State
    ' An empty sAvailability keeps the previous m_Availability and leaves Availability out of the
    ' packet.
    If Len(sAvailability) > 0 Then
      m_Availability = UCase(sAvailability)
      Vars.Value("Availability") = m_Availability
    End If
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    ' This test uses the argument as passed, so only the exact uppercase "ONHOOK" triggers the
    ' sweep, although m_State is stored uppercased either way.
    If sDeviceState = "ONHOOK" Then
      ' Each valid connection gets its own CONNECTIONREMOVE event, numbered from the shared
      ' counter. Subscribers run while syncConnections is held.
      If Not m_MultiDev And UBound(Connections) > 0 Then
        SyncLock syncConnections
          For Each cx In Connections
            If cx Is Nothing OrElse Not cx.Valid Then Continue For
            Dim v As UCClient.dbPacket = cx.Clone
            v.Value("AccountId") = m_Id
            v.Value("Event") = "CONNECTIONREMOVE"
            EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
            v.Value("EventNo") = EventNo
            RaiseDeviceEvent(v)
          Next
          ' Keeps only slot 0. syncConnections is a separate object, so the lock still applies to
          ' the shrunk array.
          ReDim Preserve Connections(0)
        End SyncLock
      End If
    End If
    ' The removals are raised before the STATEUPDATE, so listeners see the calls go before the
    ' on-hook state arrives.
    RaiseDeviceEvent(Vars)
  End Sub

  ''' <summary>
  ''' Same dedupe as PostStateEvent, applied to the agent state. Only a change from the stored
  ''' uppercase value raises AGENTSTATEUPDATE.
  ''' </summary>
  Protected Sub PostAgentStateEvent(sAgentState As String)
    ' <packet>
    '   <event>AGENTSTATEUPDATE</event>
    '   <agentstate></agentstate>
    ' </packet>
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ PostAgentStateEvent")
    Resume Next
EndProc:
    If m_AgentState = UCase(sAgentState) Then Return

    Dim Vars As New UCClient.dbPacket("Packet")
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    Vars.Value("Event") = "AGENTSTATEUPDATE"
    m_AgentState = UCase(sAgentState)
    Vars.Value("AgentState") = m_AgentState
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)

  End Sub

  ''' <summary>
  ''' Applies one host connection update to the table and raises the merged result. First sState
  ''' picks the event kind. Then the slot is found by HostId or by PreviousConnection, or a slot is
  ''' allocated. Incoming contacts are compared with the stored ones, the packet is merged, the
  ''' state is stored, and the active Ids are recomputed. Finally actions are added and the merged
  ''' packet is raised.
  ''' </summary>
  Private Sub PostConnectionEvent(HostId As String, sState As String, Optional Vars As UCClient.dbPacket = Nothing)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ PostConnectionEvent")
    Resume Next
EndProc:
    Dim Number As String
    Dim iIndex As Integer
    Dim j As Integer
    Dim LastHostId As String
    Dim bSearchCaller As Boolean
    Dim bSearchCalled As Boolean
    Dim ContactTel As String

    ' Without a HostId there is no key to file the update under, so it is ignored.
    If Len(HostId) = 0 Then Exit Sub

    If Vars Is Nothing Then Vars = New UCClient.dbPacket
    sState = UCase(sState)

    ' PreviousConnection names the host id this connection had before. The lookup loop uses it to
    ' re-key an existing slot instead of starting a new call.
    LastHostId = Vars.Value("PreviousConnection")
    ' CLEARED becomes a CONNECTIONREMOVE event. sState stays "CLEARED", so the slot is emptied at
    ' the end.
    If sState = "CLEARED" Then
      Vars.Value("Event") = "CONNECTIONREMOVE"
    ElseIf sState = "REFRESH" Then
      sState = Vars.Value("State")
      bSearchCaller = True
      bSearchCalled = True
    ElseIf sState = "UPDATE" Then
      Vars.Value("Event") = "CONNECTIONUPDATE"
    Else
      ' A state starting with "_" is private. It travels in Private\State, and sState is emptied
      ' so the stored State is not overwritten.
      If Left(sState, 1) = "_" Then
        Vars.Value("Event") = "Private"
        Vars.Value("Private\State") = sState
        sState = ""
      Else
        Vars.Value("Event") = "CONNECTIONUPDATE"
        Vars.Value("State") = sState
      End If
    End If

    ' Number moves to the caller side for Ringing or Queued (any case) and to the called side
    ' otherwise. Example: Number "200" with RINGING sets Call\CallerTel to "200" and clears Number
    ' before the merge.
    Number = Vars.Value("Number")
    If Len(Number) > 0 Then
      If InStr(",Ringing,Queued,", "," & sState & ",", CompareMethod.Text) > 0 Then
        Vars.Value("Call\CallerTel") = Number
      Else
        Vars.Value("Call\CalledTel") = Number
      End If
      Vars.Value("Number") = ""
    End If

    SyncLock syncConnections
      If Len(HostId) > 0 Then
        iIndex = 0
        ' If no slot matches, the loop ends with j = UBound + 1. With only slot 0 present the loop
        ' does not run and j is 1. The allocation below relies on that value.
        For j = 1 To UBound(Connections)
          If Connections(j).HostId = HostId Then
            If sState = "UPDATE" Then sState = Connections(j).State
            ' Seconds since the local start time. A slot without _LocalStart uses Now as the
            ' default, which gives 0.
            Connections(j).Value("Call\DurationTotal") = DateDiff(DateInterval.Second, Connections(j).Value("_LocalStart", Now), Now)
            Exit For
          ElseIf Len(LastHostId) > 0 AndAlso Connections(j).HostId = LastHostId Then
            Connections(j).HostId = HostId
            If sState = "UPDATE" Then sState = Connections(j).State
            Connections(j).Value("Call\DurationTotal") = DateDiff(DateInterval.Second, Connections(j).Value("_LocalStart", Now), Now)
            Exit For
          ElseIf iIndex = 0 Then
            If Len(Connections(j).HostId) = 0 Then iIndex = j
          End If
        Next
        ' Reaching here with "UPDATE" means no slot matched, so an update for an unknown
        ' connection raises nothing.
        If sState = "UPDATE" Then Return
        ' The loop ran past the end, so nothing matched. The remembered free slot is reused, or
        ' one slot is appended. Either way the new call gets Start (UTC) and Missed "1"; Missed
        ' goes back to "0" when the call reaches CONNECTED.
        If j > UBound(Connections) Then
          If iIndex > 0 Then
            j = iIndex
          Else
            ' j is UBound + 1 here, so ReDim Preserve adds exactly one slot, and it is filled with
            ' a fresh Connection.
            ReDim Preserve Connections(j)
            Connections(j) = New Connection()
          End If
          Connections(j).Value("Start") = Now.ToUniversalTime
          Connections(j).Value("Missed") = "1"
          ' A slot whose Id is still set keeps it. An empty one gets a new GUID string, which
          ' becomes the Id that GetConnection and the Active Ids use.
          If Len(Connections(j).Value("Id")) = 0 Then Connections(j).Value("Id") = GetGuid(False)
          Connections(j).HostId = HostId
          Connections(j).Value("_LocalStart") = Now
          If Not Connections(j).HasValue("Direction") Then
            Select Case sState
              Case "DIALTONE", "DIALING", "RINGBACK"
                Connections(j).Value("Direction") = "O"
              Case "RINGING"
                Connections(j).Value("Direction") = "I"
            End Select
          End If
        End If

      End If

      ' Only for CONNECTIONUPDATE: when the incoming contact differs from the stored one, the
      ' stored contact subpacket is dropped, so the merge does not mix fields of two contacts.
      If Vars.Value("Event") = "CONNECTIONUPDATE" Then
        If Vars.HasSubPacket("Call\CallerContact") Then
          ContactTel = Vars.Value("Call\CallerContact\Tel")
          ' A change is any of: a non-empty incoming Tel that differs from the stored Tel (stored
          ' default "#"), a different ForeignId (both default "@@@"), a different Name, or
          ' Refresh. A missing incoming Name defaults to the stored Name, so leaving Name out is
          ' not a change.
          If (Len(ContactTel) > 0 AndAlso (Connections(j).Value("Call\CallerContact\Tel", "#") <> ContactTel)) OrElse
                      (Vars.Value("Call\CallerContact\ForeignId", "@@@") <> Connections(j).Value("Call\CallerContact\ForeignId", "@@@")) OrElse
                      (Vars.Value("Call\CallerContact\Name", Connections(j).Value("Call\CallerContact\Name", "@@@")) <> Connections(j).Value("Call\CallerContact\Name", "@@@")) OrElse
                      IsTrue(Vars.Value("Refresh")) Then
            Connections(j).SubPacket("Call").Remove("CallerContact")
            ' With m_MinSearchLen at its default of 6, the CI and CU classes leave the search flag
            ' False. Every other class sets it True.
            Select Case Vars.Value("Call\CallerContact\ClassType")
              Case "CI", "CU"
                bSearchCaller = m_MinSearchLen < 6
              Case Else
                bSearchCaller = True
            End Select
          End If
        End If
        ' The called side is compared only when the incoming Tel is non-empty. On the caller side
        ' an empty Tel can still count as a change through ForeignId or Name.
        If Vars.HasSubPacket("Call\CalledContact") Then
          ContactTel = Vars.Value("Call\CalledContact\Tel")
          If Len(ContactTel) > 0 Then
            If (Connections(j).Value("Call\CalledContact\Tel", "#") <> ContactTel) OrElse
                        (Vars.Value("Call\CalledContact\ForeignId", "@@@") <> Connections(j).Value("Call\CalledContact\ForeignId", "@@@")) OrElse
                        (Vars.Value("Call\CalledContact\Name", Connections(j).Value("Call\CalledContact\Name", "@@@")) <> Connections(j).Value("Call\CalledContact\Name", "@@@")) OrElse
                        IsTrue(Vars.Value("Refresh")) Then
              Connections(j).SubPacket("Call").Remove("CalledContact")
              Select Case Vars.Value("Call\CalledContact\ClassType")
                Case "CI", "CU"
                  bSearchCalled = m_MinSearchLen < 6
                Case Else
                  bSearchCalled = True
              End Select

            End If
          End If
        End If
      End If

      ' A stored contact with an Icon gets an empty DisplayName in the outgoing values.
      If Connections(j).HasValue("Call\CallerContact\Icon") Then
        Vars.Value("Call\CallerContact\DisplayName") = ""
      End If
      If Connections(j).HasValue("Call\CalledContact\Icon") Then
        Vars.Value("Call\CalledContact\DisplayName") = ""
      End If
      ' DisplayTel defaults to the raw Tel, so listeners always find a value to show.
      If Not Vars.HasValue("Call\CallerContact\DisplayTel") Then
        Vars.Value("Call\CallerContact\DisplayTel") = Vars.Value("Call\CallerContact\Tel")
      End If
      If Not Vars.HasValue("Call\CalledContact\DisplayTel") Then
        Vars.Value("Call\CalledContact\DisplayTel") = Vars.Value("Call\CalledContact\Tel")
      End If

      ' The stored connection absorbs the update, and the event is built from a clone of the
      ' merged result, so listeners receive the full connection and not only the changed fields.
      Connections(j).Merge(Vars)
      Vars = Connections(j).Clone
      ' State is written after the clone. The event shows the State that came in the packet, or
      ' the one stored before, while the table holds sState. For CLEARED the event keeps the
      ' earlier state unless the packet carried one.
      If Len(sState) Then
        Connections(j).Value("State") = sState
        If sState = "CONNECTED" Then
          ' Reaching CONNECTED marks the call as answered, both at the top level and under Call.
          Connections(j).Value("Missed") = "0"
          Connections(j).Value("Call\Missed") = "0"
        End If
      Else
        ' A private update (empty sState) reports the stored State so the event still carries one.
        Vars.Value("State") = Connections(j).Value("State")
      End If
      ' The event's ConnectionId is the host id, not the connection's own Id.
      Vars.Value("ConnectionId") = HostId
      ' A cleared slot becomes an empty Connection, whose empty HostId lets the next new call
      ' reuse it. A CLEARED for an unknown HostId still fills a new slot and empties it here, so a
      ' removal event is raised anyway.
      If UCase(sState) = "CLEARED" Then Connections(j) = New Connection
    End SyncLock

    ' Runs after the table change and before AddCallActions, which reads the Ids it sets.
    SetActiveConnection()


    AddCallActions(Vars)
    ' Reset "1" tells listeners the last call ended: it is set only on CLEARED when no active
    ' connection is left.
    If sState = "CLEARED" And Len(m_ActiveConnectionId) = 0 Then
      Vars.Value("Reset") = "1"
    End If
    EventNo = IIf(EventNo = 100000, 1, EventNo + 1)
    Vars.Value("EventNo") = EventNo
    If Len(Vars.Value("AccountId")) = 0 Then Vars.Value("AccountId") = m_Id
    RaiseDeviceEvent(Vars)

  End Sub

  ''' <summary>
  ''' Raises DeviceEvent under syncDeviceEvent, so handlers run one at a time. A handler that raises
  ''' further events from the same thread re-enters the lock.
  ''' </summary>
  Public Sub RaiseDeviceEvent(Vars As UCClient.dbPacket)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ RaiseDeviceEvent")
    Resume Next
EndProc:
    SyncLock syncDeviceEvent
      RaiseEvent DeviceEvent(Vars)
    End SyncLock
  End Sub

  ''' <summary>
  ''' Builds the Actions subpacket for a connection. A state-specific action list is adjusted for
  ''' held calls and capability flags, then split into Action entries, and the header Ids from
  ''' SetActiveConnection are added. The packet is changed in place.
  ''' </summary>
  Private Sub AddCallActions(ByRef xPacket As UCClient.dbPacket)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ Device.AddCallActions")
    Resume Next
EndProc:
    Dim sAction As String
    Dim xActions As New UCClient.dbPacket("Actions")
    Dim sId As String = xPacket.Id
    Dim sState As String = UCase(xPacket.Value("State"))
    Dim sOptionals As String = ""

    ' The same direction guess as PostConnectionEvent, applied to packets that still lack
    ' Direction.
    If Not xPacket.HasValue("Direction") Then
      Select Case sState
        Case "DIALTONE", "DIALING", "RINGBACK"
          xPacket.Value("Direction") = "O"
        Case "RINGING"
          xPacket.Value("Direction") = "I"
      End Select
    End If

    ' Format: entries separated by ";". An entry is either display text, whose call becomes the
    ' text without spaces, or "Text,Call(args)".
    Select Case sState

      Case "DIALBACK"
        sAction = "Answer;Hangup;"
      Case "TRANSFERING"
        sAction = "Cancel;"
      Case "COMPLETED"
        sAction = "Edit call"
      Case "CONFERENCED", "CONNECTED"
        sAction = "Hangup;Hold;Consult,MakeCall(Consult);Transfer,MakeCall(Transfer);Conference,MakeCall(Conference);Feature,MakeCall(Feature);Send digits,SendDigits()"
      Case "DIALTONE"
        sAction = "Make call;Hangup;"
      Case "DISCONNECTED"
        sAction = "Hangup;"
      Case "HELD"
        sAction = "Unhold;Make call;"
      Case "RINGING"
        sAction = "Answer;Deflect,MakeCall(Deflect);"
      Case "HELDXFER"
        sAction = "Make call;Cancel;"
      Case Else
        sAction = "Hangup;"

    End Select

    ' While another call is held, a CONNECTED outgoing call, or any CONNECTED call when a HELDXFER
    ' connection exists, gets consult completion (Complete, Conference, Cancel). A dialing or
    ' ringback call gets Complete and Cancel. Every call also carries the held Id.
    If Len(m_HeldConnectionId) > 0 Then
      Select Case sState
        Case "CONNECTED"
          If xPacket.Value("Direction") <> "I" OrElse GetConnection("", "HELDXFER") IsNot Nothing Then
            sAction = "Complete;Conference;Cancel;Send digits,SendDigits()"
          End If
        Case "DIALING", "RINGBACK"
          sAction = "Complete;Cancel;"
      End Select
      ' Added before the closing parenthesis of each generated call, as in
      ' "Complete(,ConnectionId=a,HeldConnectionId=h)".
      sOptionals = ",HeldConnectionId=" & m_HeldConnectionId
    End If

    ' Answer is removed when the capability is off or the packet asks for it. NoAnswer is then
    ' written into the packet, so later rebuilds of the same packet drop Answer too.
    If IsFalse(m_Capabilities.Value("Answer", "Yes")) Or IsTrue(xPacket.Value("NoAnswer")) Then
      sAction = Replace(sAction, "Answer;", "")
      xPacket.Value("NoAnswer") = "1"
    End If
    ' Defaults differ: AnswerDialback and CallFeature are read with "No" when unset, and the other
    ' capabilities here with "Yes".
    If sState = "DIALBACK" AndAlso IsFalse(m_Capabilities.Value("AnswerDialback", "No")) Then
      sAction = Replace(sAction, "Answer;", "")
    End If
    If IsFalse(m_Capabilities.Value("CallFeature", "No")) Then
      sAction = Replace(sAction, "Feature,MakeCall(Feature);", "")
    End If
    If IsFalse(m_Capabilities.Value("BlindTransfer", "Yes")) Then
      sAction = Replace(sAction, "Transfer,MakeCall(Transfer);", "")
    End If
    ' Without Consult, the consult entries, Complete and Make call are removed, and Cancel becomes
    ' Hangup.
    If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
      sAction = Replace(sAction, "Consult,MakeCall(Consult);", "")
    End If
    If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
      sAction = Replace(sAction, "Complete;", "")
    End If
    If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
      sAction = Replace(sAction, "Cancel;", "Hangup;")
    End If
    If IsFalse(m_Capabilities.Value("Consult", "Yes")) Then
      sAction = Replace(sAction, "Make call;", "")
    End If
    ' Video is offered only for CONNECTED calls, when "-videobeta" is on the command line and the
    ' Video capability allows it.
    If InStr(Command(), "-videobeta", CompareMethod.Text) > 0 And
            IsTrue(m_Capabilities.Value("Video", "Yes")) And
            sState = "CONNECTED" Then
      sAction = Replace(sAction, "Hangup;", "Hangup;Video;")
    End If
    If IsFalse(m_Capabilities.Value("Conference", "Yes")) Then
      sAction = Replace(sAction, "Conference,MakeCall(Conference);", "")
      sAction = Replace(sAction, "Conference;", "")
    End If

    ' With Hangup off, DIALBACK keeps Hangup unless HangupDialback is also off. The plain
    ' Conference entry goes either way.
    If IsFalse(m_Capabilities.Value("Hangup", "Yes")) Then
      If sState <> "DIALBACK" Then
        sAction = Replace(sAction, "Hangup;", "")
      ElseIf IsFalse(m_Capabilities.Value("HangupDialback", "Yes")) Then
        sAction = Replace(sAction, "Hangup;", "")
      End If
      sAction = Replace(sAction, "Conference;", "")
    End If

    If IsFalse(m_Capabilities.Value("DTMF", "Yes")) Then
      sAction = Replace(sAction, "Send digits,SendDigits()", "")
    End If
    If IsFalse(m_Capabilities.Value("Deflect", "Yes")) Then
      sAction = Replace(sAction, "Deflect,MakeCall(Deflect);", "")
    End If

    If IsFalse(m_Capabilities.Value("Hold", "Yes")) Then
      sAction = Replace(sAction, "Hold;", "")
      sAction = Replace(sAction, "Unhold;", "")
    End If

    ' Example for Id "a": "Hold" becomes Text "Hold", Action "Hold(,ConnectionId=a)", Picture
    ' Proper("Hold") followed by "16". "Make call" becomes "Makecall(,ConnectionId=a)". Empty
    ' pieces from trailing ";" are skipped.
    For Each sText As String In sAction.Split(";")

      If Len(sText) Then
        Dim xAction As New UCClient.dbPacket("Action")
        Dim sCall As String
        If InStr(sText, ",") > 0 Then
          sCall = Mid(sText, InStr(sText, ",") + 1)
          sText = Left(sText, InStr(sText, ",") - 1)
          ' Example: "Consult,MakeCall(Consult)" gives Text "Consult" and Action
          ' "MakeCall(Consult,ConnectionId=a)".
          sCall = Replace(sCall, ")", ",ConnectionId=" & sId & sOptionals & ")")
        Else
          sCall = Replace(sText, " ", "") & "(,ConnectionId=" & sId & sOptionals & ")"
        End If
        xAction.Value("Text") = sText
        xAction.Value("Picture") = Proper(sText) & "16"
        xAction.Value("Action") = sCall

        xActions.Append(xAction)
      End If
    Next

    ' Hangup targets the connected call. Failing that, it targets the active call unless that call
    ' is the ringing one. Example: with only a ringing call, HangupConnectionId is empty and
    ' AnswerConnectionId names it.
    xActions.Value("HangupConnectionId") = IIf(Len(m_ConnectedConnectionId) > 0, m_ConnectedConnectionId, IIf(m_RingingConnectionId <> m_ActiveConnectionId, m_ActiveConnectionId, ""))
    xActions.Value("HoldConnectionId") = m_ConnectedConnectionId
    xActions.Value("UnholdConnectionId") = m_HeldConnectionId
    xActions.Value("AnswerConnectionId") = m_RingingConnectionId

    xPacket.SubPacket("Actions") = xActions
  End Sub

  ''' <summary>
  ''' Raises PendingEvent under the same lock as DeviceEvent. PendingId is set, RequestId is
  ''' blanked, and AccountId defaults to this device.
  ''' </summary>
  Private Sub PostPendingEvent(sPendingId As String, Optional Result As UCClient.dbResult = Nothing)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ PostPendingEvent")
    Resume Next
EndProc:
    If Result Is Nothing Then Result = New UCClient.dbResult
    Result.Packet.Value("PendingId") = sPendingId
    Result.Packet.Value("RequestId") = ""
    If Len(Result.Packet.Value("AccountId")) = 0 Then Result.Packet.Value("AccountId") = m_Id
    SyncLock syncDeviceEvent
      RaiseEvent PendingEvent(Result)
    End SyncLock
  End Sub

  ''' <summary>
  ''' Recomputes the ringing, held, connected and active Ids from the table, so they are not left
  ''' pointing at removed calls.
  ''' </summary>
  Private Sub SetActiveConnection()
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & "  @  Device.SetActiveConnection")
    Resume Next
EndProc:
    Dim HeldId As String = ""
    Dim RingingId As String = ""
    Dim ActiveId As String = ""
    Dim ConnectedId As String = ""

    SyncLock syncConnections
      For Each cx In Connections
        If cx Is Nothing Then Continue For
        ' When several calls share a state, the last CONNECTED and the last RINGING win. HELDXFER
        ' wins over HELD, and the first HELD or other-state call wins. Cleared slots have an empty
        ' Id, so they never set an Id.
        Select Case cx.State
          Case "CONNECTED"
            ConnectedId = cx.Id
          Case "RINGING"
            RingingId = cx.Id
          Case "HELDXFER"
            HeldId = cx.Id
          Case "HELD"
            If Len(HeldId) = 0 Then HeldId = cx.Id
          Case Else
            If Len(ActiveId) = 0 Then ActiveId = cx.Id
        End Select
      Next
    End SyncLock

    ' Priority for the active Id: ringing, then connected, then the first other call, then held.
    ' Example: A CONNECTED and B RINGING gives Active B and Connected A.
    If Len(ConnectedId) > 0 Then ActiveId = ConnectedId
    If Len(RingingId) > 0 Then ActiveId = RingingId
    m_RingingConnectionId = RingingId
    m_HeldConnectionId = HeldId
    m_ConnectedConnectionId = ConnectedId
    m_ActiveConnectionId = ActiveId
    ' When only held calls remain, the held call becomes active, so Reset is not raised while a
    ' call is on hold.
    If Len(m_ActiveConnectionId) = 0 Then m_ActiveConnectionId = m_HeldConnectionId

  End Sub

  ''' <summary>
  ''' Appends a row with the time to tenths of a second, the text and the optional device name to
  ''' m_Log, and echoes the text to diagnostics output.
  ''' </summary>
  Protected Sub AppendLog(sText As String, Optional sName As String = "")
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & "  @  Device.AppendLog")
    Resume Next
EndProc:
    Dim Rec As New UCClient.dbPacket("Row")
    Rec.Value("Time") = Format(Now, "HH:mm:ss.f")
    Rec.Value("Data") = sText
    Rec.Value("Device") = sName
    DiagnosticsOutput("Log: " & sText)
    m_Log.Append(Rec)
  End Sub

  ''' <summary>
  ''' Keeps digits, * and #. With AllowSpace it also keeps ".()+;" before a digit and single spaces.
  ''' Example: "+1 (555) 12" stays "+1 (555) 12" with AllowSpace and becomes "155512" without it.
  ''' </summary>
  Protected Function DigitsOnly(Txt As String, Optional AllowSpace As Boolean = False) As String
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & "  @  Device.DigitsOnly")
    Resume Next
EndProc:
    Dim sTxt As String = ""
    While Len(Txt)
      If InStr("0123456789*#", Left(Txt, 1)) Then sTxt = sTxt & Left(Txt, 1)
      ' The next non-blank character, from the following ten, must be a digit. A trailing ")" is
      ' dropped, because the appended "x" is then the first character tested.
      If AllowSpace And InStr(".()+;", Left(Txt, 1)) And InStr("0123456789", Left(Trim(Mid(Txt, 2, 10)) & "x", 1)) > 0 Then sTxt = sTxt & Left(Txt, 1)
      ' A space is kept only when the last kept character is not a space. Runs collapse to one
      ' space, and a leading space is dropped.
      If AllowSpace And Left(Txt, 1) = " " And Right(" " & sTxt, 1) <> " " Then sTxt = sTxt & " "
      Txt = Mid(Txt, 2)
    End While
    Return sTxt
  End Function

  ''' <summary>
  ''' Uses the global display name unless m_Branding2 supplies an ApplicationDisplayName text.
  ''' </summary>
  Friend Function ApplicationName() As String
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ Device.ApplicationName")
    Resume Next
EndProc:
    Dim AppName As String = gAppDisplayName

    If m_Branding2 IsNot Nothing Then
      AppName = m_Branding2.GetText("ApplicationDisplayName", AppName)
    End If

    Return AppName

  End Function

  ''' <summary>
  ''' The name falls back from ContactName to Contact to Name, and the company from CompanyName to
  ''' Company. Example: "Ann" and "Acme" give "Ann, Acme". Either alone is returned as is.
  ''' </summary>
  Private Function GetDisplayName(Contact As UCClient.dbPacket) As String
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & "  @  Device.GetDisplayName")
    Resume Next
EndProc:
    Dim Name1, Name2 As String
    Name1 = Contact.Value("ContactName", Contact.Value("Contact", Contact.Value("Name")))
    Name2 = Contact.Value("CompanyName", Contact.Value("Company"))
    If Len(Name1) > 0 And Len(Name2) > 0 Then
      Return Name1 & ", " & Name2
    ElseIf Len(Name1) > 0 Then
      Return Name1
    Else
      Return Name2
    End If
  End Function

  ''' <summary>
  ''' Matches the connection's Id, not its HostId. When none matches, the function returns Nothing.
  ''' </summary>
  Public Function GetConnectionValue(ConnId As String, sValueName As String) As String
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ GetConnectionValue")
    Resume Next
EndProc:
    SyncLock syncConnections
      For Each cx In Connections
        If cx IsNot Nothing AndAlso cx.Id = ConnId Then
          Return cx.Value(sValueName)
        End If
      Next
    End SyncLock
  End Function

  ''' <summary>
  ''' Writes to the first connection with that Id and ignores the call when no connection has that
  ''' Id. No event is raised for the change.
  ''' </summary>
  Public Sub SetConnectionValue(ConnId As String, sValueName As String, sValue As String)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ SetConnectionValue")
    Resume Next
EndProc:
    SyncLock syncConnections
      For Each cx In Connections
        If cx IsNot Nothing AndAlso cx.Id = ConnId Then
          cx.Value(sValueName) = sValue
          Exit For
        End If
      Next
    End SyncLock
  End Sub

  ''' <summary>
  ''' Nothing to install. It always reports SUCCESS.
  ''' </summary>
  Public Function Install() As UCClient.dbResult

    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.Install")
    Resume Next
EndProc:

    Return New UCClient.dbResult("SUCCESS")

  End Function

  ''' <summary>
  ''' Shows the action form for page "ACTION" and the configuration form otherwise. The shared
  ''' TempVars packet carries the values into the form and back out as the result.
  ''' </summary>
  Public Function Configure(rd As UCClient.dbPacket) As UCClient.dbResult

    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.Configure")
    Resume Next
EndProc:
    Dim frm As Form
    ' An empty page selects the configuration form.
    Dim sPage As String = If(rd Is Nothing, "", rd.Value("Page"))

    If rd Is Nothing Then
      TempVars = New UCClient.dbPacket
    Else
      TempVars = rd.Clone
    End If
    TempVars.Value("Page") = UCase(sPage)

    If UCase(sPage) = "ACTION" Then
      frm = New frmAction
    Else
      frm = New frmConfig
    End If

    If Translation IsNot Nothing Then frm.RightToLeft = Translation.RightToLeft
    If Translation IsNot Nothing Then frm.RightToLeftLayout = Translation.RightToLeft
    ' ShowDialog blocks until the form closes, so TempVars holds the form's edits when it is
    ' returned.
    frm.ShowDialog()
    frm.Dispose()

    Return New UCClient.dbResult("SUCCESS", TempVars)

  End Function

  ''' <summary>
  ''' Initializes the base state first, then passes the configuration XML to the helper server.
  ''' NOSESSION means CheckClient could not reach the server.
  ''' </summary>
  Public Function Initialize(Config As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Initialize, UCClient.Interfaces.IDeviceCalendar.Initialize, UCClient.Interfaces.IDeviceMessaging.Initialize, UCClient.Interfaces.IDeviceTasks.Initialize

    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.Initialize")
    Resume Next
EndProc:
    InitializeBase(Config)
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    Return New UCClient.dbResult(m_DeviceSrv.Initialize(Config.OuterXml))

  End Function

  Public Function Load() As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Load, UCClient.Interfaces.IDeviceCalendar.Load, UCClient.Interfaces.IDeviceMessaging.Load, UCClient.Interfaces.IDeviceTasks.Load
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.Load")
    Resume Next
EndProc:
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    Return New UCClient.dbResult(m_DeviceSrv.Load())

  End Function

  ''' <summary>
  ''' The server is told to unload, then the proxy and the process reference are dropped. The next
  ''' CheckClient therefore connects again from scratch.
  ''' </summary>
  Public Function Unload() As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Unload, UCClient.Interfaces.IDeviceCalendar.Unload, UCClient.Interfaces.IDeviceMessaging.Unload, UCClient.Interfaces.IDeviceTasks.Unload
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.Unload")
    Resume Next
EndProc:
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    ' From here errors are skipped, so a failing remote Unload still clears both references.
    On Error Resume Next
    m_DeviceSrv.Unload()
    ' m_Process is Shared, so this clears the reference for every Device in the process. Setting
    ' it to Nothing does not end the helper process.
    m_Process = Nothing
    m_DeviceSrv = Nothing
    Return New UCClient.dbResult("SUCCESS")

  End Function

  ''' <summary>
  ''' Each Cache* call checks the session first and wraps the server's reply in a dbResult.
  ''' </summary>
  Public Function CacheStart(sType As String) As UCClient.dbResult
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.CacheStart")
    Resume Next
EndProc:
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    Return New UCClient.dbResult(m_DeviceSrv.CacheStart(sType))
  End Function

  Public Function CacheStop() As UCClient.dbResult
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.CacheStop")
    Resume Next
EndProc:
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    Return New UCClient.dbResult(m_DeviceSrv.CacheStop())
  End Function

  ''' <summary>
  ''' Fetches appointments from the server and adds an AbsenceText built from the subject and
  ''' location.
  ''' </summary>
  Public Function GetAppointments(dFrom As DateTime, dTo As DateTime, iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceCalendar.GetAppointments
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.GetAppointments")
    Resume Next
EndProc:
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    Dim Result As New UCClient.dbResult(m_DeviceSrv.GetAppointments(dFrom, dTo, iMaxRows))
    ' A busy slot with no subject is labelled QT("Meeting"). A missing Profile counts as
    ' AVAILABLE.
    If Len(Result.Value("Subject")) = 0 AndAlso UCase(Result.Value("Profile", "AVAILABLE")) <> "AVAILABLE" Then
      Result.Packet.Value("Subject") = QT("Meeting")
    End If
    ' Example: Subject "Review", Location "Room 4" gives "Review (Room 4)". Without a location it
    ' is just "Review".
    Result.Packet.Value("AbsenceText") = Result.Value("Subject") & IIf(Len(Result.Value("Location")) > 0, " (" & Result.Value("Location") & ")", "")
    Return Result

  End Function

  Public Function GetTasks(dFrom As DateTime, dTo As DateTime, iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceTasks.GetTasks
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.GetTasks")
    Resume Next
EndProc:
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    Return New UCClient.dbResult(m_DeviceSrv.GetTasks(dFrom, dTo, iMaxRows))

  End Function

  ''' <summary>
  ''' A missing filter is sent as an empty packet.
  ''' </summary>
  Public Function GetThreads(Filter As UCClient.dbPacket, iMaxRows As Integer, iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetThreads
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.GetThreads")
    Resume Next
EndProc:
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

    If Filter Is Nothing Then Filter = New UCClient.dbPacket
    Return New UCClient.dbResult(m_DeviceSrv.GetThreads(Filter.OuterXml, iMaxRows, iPageNo))

  End Function

  Public Function GetMessages(Filter As UCClient.dbPacket, iMaxRows As Integer, iPageNo As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetMessages
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.GetMessages")
    Resume Next
EndProc:
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

    Return New UCClient.dbResult(m_DeviceSrv.GetMessages(Filter.OuterXml, iMaxRows, iPageNo))

  End Function

  Public Function GetContactData(sType As String, sContactId As String) As UCClient.dbResult
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.GetContactData")
    Resume Next
EndProc:
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")

    Return New UCClient.dbResult(m_DeviceSrv.GetContactData(sType, sContactId))

  End Function

  ''' <summary>
  ''' With NewMethod on (the default is "1"), the action is carried out here through COM automation
  ''' and SUCCESS is returned. Otherwise it is sent to the helper server and PENDING is returned.
  ''' </summary>
  Public Function DoAction(sAction As String, sContactId As String, xValues As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.DoAction
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.DoAction")
    Resume Next
EndProc:

    If IsTrue(m_Config.Value("NewMethod", "1")) Then
      Select Case UCase(sAction)
        Case "CREATEAPPOINTMENT"
          CreateAppointment(xValues)
        Case "CREATEEMAIL"
          CreateEmail(xValues)
        Case "CREATECONTACT"
          CreateContact(xValues)
        Case "ADDPHONEACTIVITY"
          AddActivityRecord(sContactId, xValues, False)
        Case "CREATEPHONEACTIVITY"
          AddActivityRecord(sContactId, xValues, True)
        ' Any other action opens the contact.
        Case Else
          ShowContact(sContactId)
      End Select
      Return New UCClient.dbResult("SUCCESS")
    End If

    ' The server route needs a live session. Without values, the shorter server overload is used.
    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    If xValues Is Nothing Then
      m_DeviceSrv.DoAction(sAction, sContactId)
    Else
      m_DeviceSrv.DoAction(sAction, sContactId, xValues.OuterXml)
    End If
    Return New UCClient.dbResult("PENDING")

  End Function

  ''' <summary>
  ''' state is indexed late-bound as action, contact Id and values packet, in that order.
  ''' </summary>
  Delegate Sub Delegate_DoAction_Async(state As Object)
  Sub DoAction_Async(state As Object)
    Dim sAction, sContactId As String
    Dim xValues As UCClient.dbPacket
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.DoAction_Async")
    Resume Next
EndProc:
    sAction = state(0)
    sContactId = state(1)
    xValues = state(2)
    If xValues Is Nothing Then
      m_DeviceSrv.DoAction(sAction, sContactId)
    Else
      m_DeviceSrv.DoAction(sAction, sContactId, xValues.OuterXml)
    End If
  End Sub

  ''' <summary>
  ''' Opens a contact in the mail application. "GAL:"-prefixed Ids are looked up in the global
  ''' address list, and others by item Id.
  ''' </summary>
  Private Sub ShowContact(sContactId As String)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.ShowContact")
    Resume Next
EndProc:
    Dim parent = Nothing
    Dim [nameSpace] = Nothing
    Dim OutlookItem As Object
    ' GetObject raises an error when no instance is running. Errors are skipped so CreateObject
    ' can start one below.
    On Error Resume Next
    If parent Is Nothing Then parent = GetObject(, "Outlook.application")
    On Error GoTo Err_
    If parent Is Nothing Then parent = CreateObject("Outlook.application")
    ' With no automation object there is nothing to show, so the method exits.
    If parent Is Nothing Then Exit Sub

    [nameSpace] = parent.GetNamespace("MAPI")
    ' An empty or "(DEFAULT)" profile is replaced by DefaultProfile under the current user's
    ' messaging profiles key. If that key is missing, the configured value is used as is.
    Dim ProfilesKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", False)
    Dim sProfile As String = m_Config.Value("Profile")
    If Len(sProfile) = 0 OrElse UCase(sProfile) = "(DEFAULT)" Then
      If ProfilesKey IsNot Nothing Then
        sProfile = ProfilesKey.GetValue("DefaultProfile")
      End If
    End If
    If ProfilesKey IsNot Nothing Then ProfilesKey.Close()

    [nameSpace].Logon(sProfile, , False, True)

    ' A GAL Id is matched against each address entry's Id, and the entry's details open over this
    ' process's main window.
    If Left(sContactId, 4) = "GAL:" Then
      sContactId = Mid(sContactId, 5)
      For Each CurItem In [nameSpace].addresslists("Global Address List").addressentries
        If CurItem.Id = sContactId Then
          CurItem.Details(System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle)
        End If
      Next
    Else
      OutlookItem = [nameSpace].GetItemFromID(sContactId)
      If OutlookItem IsNot Nothing Then
        OutlookItem.Display()
      End If
    End If


    OutlookItem = Nothing
    [nameSpace] = Nothing
    parent = Nothing

  End Sub

  ''' <summary>
  ''' Opens a new appointment form addressed to the contact's email, for the user to complete.
  ''' </summary>
  Private Sub CreateAppointment(xValues As UCClient.dbPacket)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.CreateAppointment")
    Resume Next
EndProc:
    Dim parent = Nothing
    Dim [nameSpace] = Nothing
    Dim rootFolder, appointment As Object
    ' The email is read from this device's own subpacket, Data\Device followed by m_Id.
    Dim sEmail As String = xValues.Value("Data\Device" & m_Id & "\Email")
    Dim dDate As Date = CDate(xValues.Value("Date", Now))

    On Error Resume Next
    If parent Is Nothing Then parent = GetObject(, "Outlook.application")
    On Error GoTo Err_
    If parent Is Nothing Then parent = CreateObject("Outlook.application")

    [nameSpace] = parent.GetNamespace("MAPI")
    Dim ProfilesKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", False)
    Dim sProfile As String = m_Config.Value("Profile")
    If Len(sProfile) = 0 OrElse UCase(sProfile) = "(DEFAULT)" Then
      If ProfilesKey IsNot Nothing Then
        sProfile = ProfilesKey.GetValue("DefaultProfile")
      End If
    End If
    If ProfilesKey IsNot Nothing Then ProfilesKey.Close()

    [nameSpace].Logon(sProfile, , False, True)

    rootFolder = [nameSpace].getDefaultFolder(9)

    appointment = rootFolder.Items.add("IPM.Appointment")
    If appointment IsNot Nothing Then
      ' Start and End are equal, so the form opens with a zero-length appointment at the given
      ' Date, or at Now when Date is missing.
      appointment.Start = dDate
      appointment.End = dDate

      appointment.Recipients.Add(sEmail)
      appointment.display()
      appointment = Nothing
    End If

    rootFolder = Nothing
    [nameSpace] = Nothing
    parent = Nothing

  End Sub

  ''' <summary>
  ''' Opens a new mail form with the contact's email in To.
  ''' </summary>
  Private Sub CreateEmail(xValues As UCClient.dbPacket)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.CreateEmail")
    Resume Next
EndProc:
    Dim parent = Nothing
    Dim [nameSpace] = Nothing
    Dim rootFolder, mail As Object
    Dim sEmail As String = xValues.Value("Data\Device" & m_Id & "\Email")

    On Error Resume Next
    If parent Is Nothing Then parent = GetObject(, "Outlook.application")
    On Error GoTo Err_
    If parent Is Nothing Then parent = CreateObject("Outlook.application")

    [nameSpace] = parent.GetNamespace("MAPI")
    Dim ProfilesKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", False)
    Dim sProfile As String = m_Config.Value("Profile")
    If Len(sProfile) = 0 OrElse UCase(sProfile) = "(DEFAULT)" Then
      If ProfilesKey IsNot Nothing Then
        sProfile = ProfilesKey.GetValue("DefaultProfile")
      End If
    End If
    If ProfilesKey IsNot Nothing Then ProfilesKey.Close()

    [nameSpace].Logon(sProfile, , False, True)

    rootFolder = [nameSpace].getDefaultFolder(16)

    mail = rootFolder.Items.add("IPM.Mail")
    If mail IsNot Nothing Then
      mail.To = sEmail
      mail.display()
      mail = Nothing
    End If

    rootFolder = Nothing
    [nameSpace] = Nothing
    parent = Nothing

  End Sub

  ''' <summary>
  ''' Creates a phone-call activity. With bShow the form is displayed for editing. Otherwise
  ''' Duration is filled in and the activity is saved without showing it.
  ''' </summary>
  Private Sub AddActivityRecord(sContactId As String, xVals As UCClient.dbPacket, bShow As Boolean)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.AddActivityRecord")
    Resume Next
EndProc:
    Dim parent = Nothing
    Dim [nameSpace] = Nothing
    Dim rootFolder, activity, contact As Object
    Dim Subject As String

    On Error Resume Next
    If parent Is Nothing Then parent = GetObject(, "Outlook.application")
    On Error GoTo Err_
    If parent Is Nothing Then parent = CreateObject("Outlook.application")

    [nameSpace] = parent.GetNamespace("MAPI")
    Dim ProfilesKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", False)
    Dim sProfile As String = m_Config.Value("Profile")
    If Len(sProfile) = 0 OrElse UCase(sProfile) = "(DEFAULT)" Then
      If ProfilesKey IsNot Nothing Then
        sProfile = ProfilesKey.GetValue("DefaultProfile")
      End If
    End If
    If ProfilesKey IsNot Nothing Then ProfilesKey.Close()

    contact = Nothing
    [nameSpace].Logon(sProfile, , False, True)

    ' GAL entries are not items in the store, so only other contacts are fetched and linked.
    If Left(sContactId, 4) <> "GAL:" Then
      contact = [nameSpace].GetItemFromID(sContactId)
    End If

    rootFolder = [nameSpace].getDefaultFolder(11)

    activity = rootFolder.Items.add("IPM.Activity")
    Subject = QT("Phone call")
    If activity IsNot Nothing Then
      activity.Type = "Phone Call"
      activity.Subject = xVals.Value("Subject", Subject)
      activity.Body = xVals.Value("Description", Subject)
      ' The activity is linked to the contact it was made for.
      If contact IsNot Nothing Then activity.Links.Add(contact)
      ' Start comes in UTC and is converted to local time in both branches.
      If bShow Then
        activity.Start = CDate(xVals.Value("Start", Now)).ToLocalTime
        activity.Display()
      Else
        activity.Start = CDate(xVals.Value("Start", Now)).ToLocalTime
        ' Minutes from DurationTotal seconds, rounded half up, with a minimum of 1. Example: 89 s
        ' gives 1, 90 s gives 2, and 0 s gives 1.
        activity.Duration = Math.Max(1, Int((xVals.Value("DurationTotal", 0) / 60) + 0.5))
        activity.Save()
      End If

      activity = Nothing
    End If

    rootFolder = Nothing
    [nameSpace] = Nothing
    parent = Nothing

  End Sub

  ''' <summary>
  ''' Opens a new contact form with DisplayName as the name.
  ''' </summary>
  Private Sub CreateContact(xVals As UCClient.dbPacket)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.CreateContact")
    Resume Next
EndProc:
    Dim parent = Nothing
    Dim [nameSpace] = Nothing
    Dim rootFolder, contact As Object

    On Error Resume Next
    If parent Is Nothing Then parent = GetObject(, "Outlook.application")
    On Error GoTo Err_
    If parent Is Nothing Then parent = CreateObject("Outlook.application")

    [nameSpace] = parent.GetNamespace("MAPI")
    Dim ProfilesKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles", False)
    Dim sProfile As String = m_Config.Value("Profile")
    If Len(sProfile) = 0 OrElse UCase(sProfile) = "(DEFAULT)" Then
      If ProfilesKey IsNot Nothing Then
        sProfile = ProfilesKey.GetValue("DefaultProfile")
      End If
    End If
    If ProfilesKey IsNot Nothing Then ProfilesKey.Close()

    [nameSpace].Logon(sProfile, , False, True)

    rootFolder = [nameSpace].getDefaultFolder(10)
    contact = rootFolder.Items.add("IPM.Contact")
    If contact IsNot Nothing Then
      contact.name = xVals.Value("DisplayName")
      contact.display()
      contact = Nothing
    End If

    rootFolder = Nothing
    [nameSpace] = Nothing
    parent = Nothing

  End Sub

  ''' <summary>
  ''' Remoting proxy to the helper server. CheckClient creates it and replaces it when IsReady
  ''' fails. Unload clears it.
  ''' </summary>
  Friend m_DeviceSrv As devOutlookSrv.DeviceSrv = Nothing
  ''' <summary>
  ''' Shared by all Device instances, so one helper process serves the whole client process.
  ''' </summary>
  Friend Shared m_Process As Process = Nothing

  Const PluginName As String = "Outlook"
  Const PluginDescription As String = "Microsoft Outlook"

  ''' <summary>
  ''' Unlike its neighbours it has no On Error prologue, so a failing remote call reaches the caller
  ''' as an exception.
  ''' </summary>
  Public Function CacheRecord() As UCClient.dbResult

    If Not CheckClient() Then Return New UCClient.dbResult("FAILURE", "NOSESSION")
    Return New UCClient.dbResult(m_DeviceSrv.CacheRecord())

  End Function

  ''' <summary>
  ''' "TRANSLATION" sets the shared Translation object used by Configure. "DEVICE" sets m_DevUc.
  ''' Other names are ignored.
  ''' </summary>
  Public Sub SetProperty(Prop As String, Value As Object)
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.SetProperty")
    Resume Next
EndProc:
    If UCase(Prop) = "TRANSLATION" Then
      Translation = Value
    End If
    ' Assigning the WithEvents field connects m_DevUc_DeviceEvent to the new device's events.
    If UCase(Prop) = "DEVICE" Then m_DevUc = Value
  End Sub

  ''' <summary>
  ''' Connection events of the client's own device feed the connection table.
  ''' </summary>
  Private Sub m_DevUc_DeviceEvent(Vars As UCClient.dbPacket) Handles m_DevUc.DeviceEvent
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.m_DevUc_DeviceEvent")
    Resume Next
EndProc:
    ' PostConnectionEvent writes into the packet it receives, so it is handed Vars.Clone instead
    ' of Vars. A removal is passed as state CLEARED.
    Select Case UCase(Vars.Value("Event"))
      Case DeviceEventType.ConnectionUpdate
        PostConnectionEvent(Vars.Value("ConnectionId"), Vars.Value("State"), Vars.Clone)
      Case DeviceEventType.ConnectionRemove
        PostConnectionEvent(Vars.Value("ConnectionId"), "CLEARED", Vars.Clone)
    End Select
  End Sub

  ''' <summary>
  ''' Answers property queries by name, case-insensitively. Names not listed return Nothing.
  ''' </summary>
  Public Function GetProperty(sProperty As String) As Object
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.GetProperty: " & sProperty)
    Resume Next
EndProc:
    Dim Caps As UCClient.dbPacket

    Select Case UCase(sProperty)

      Case "ICON16"
        Return My.Resources.Outlook16

      Case "ICON32"
        Return My.Resources.Outlook32

      Case "CONFIGURATION"
        ' Returns the live configuration object after stamping the current Id into it, so the
        ' caller's changes affect m_Config.
        If m_Config Is Nothing Then Return New UCClient.dbPacket("Configuration")

        m_Config.Value("Id") = m_Id
        Return m_Config

      Case "CONFIGURATIONCONTROLS"
        Caps = New UCClient.dbPacket("ConfigurationControls")
        Caps.Value("Page1\Id") = "Configuration1"
        Caps.Value("Page1\Name") = "Configuration"
        Return Caps

      Case "CONFIGURATION1"
        Return New ConfigControl2

      Case "CONFIGURATIONCONTROL"
        Return New ConfigControl2

      Case "SETTINGS"
        Return New UCClient.dbPacket("Settings")

      Case "LOCALINFORMATION"
        Return New UCClient.dbPacket("LocalInformation")

      Case "FEATURES"
        Return New UCClient.dbPacket("Features")

      Case "CAPABILITIES"
        Caps = New UCClient.dbPacket("Capabilities")
        Caps.Value("Configuration") = "Yes"
        Caps.Value("Cache") = "Yes"
        Caps.Value("LocalInfo") = "Yes"
        Caps.Value("Extensions") = "No"
        Caps.Value("Agents") = "No"
        Caps.Value("Recording") = "No"
        Caps.Value("Time") = "No"
        Caps.Value("History") = "No"
        Caps.Value("Messages") = "Yes"
        Caps.Value("CreateContact") = "Yes"
        ' Activity capabilities are reported only when "-beta" appears on the command line.
        Caps.Value("ActivityCreate") = IIf(InStr(Command(), "-beta", CompareMethod.Text) <> 0, "Yes", "No")
        Caps.Value("ActivityShow") = IIf(InStr(Command(), "-beta", CompareMethod.Text) <> 0, "Yes", "No")
        Return Caps

      Case "PEERTYPES"
        Return New UCClient.dbPacket("PeerTypes")

      Case "LOG"
        ' Read straight from the server without CheckClient, so it needs a connected m_DeviceSrv.
        Return UCDatabase.StringToPacket(m_DeviceSrv.GetProperty(sProperty).ToString)

      Case "SHORTNAME"
        Return "devOutlook.Device"

      Case "TYPE"
        Return "Device"

      ' The configured Name, falling back to the plugin description.
      Case "NAME", "DISPLAYNAME"
        Return m_Config.Value("Name", PluginDescription)

      Case "ERROR"
        Return m_Error

      Case "CACHED"
        Return IsTrue(m_Config.Value("Cached"))

      Case "ACTIVITYCREATE"
        Return IsTrue(m_Config.Value("ActivityCreate"))

      Case "ACTIVITYSHOW"
        Return IsTrue(m_Config.Value("ActivityShow"))

    End Select

  End Function

  Public Function Delete(sType As String, sEntityId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Delete, UCClient.Interfaces.IDeviceCalendar.Delete, UCClient.Interfaces.IDeviceTasks.Delete
    Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  ''' <summary>
  ''' Only an entity with an Id gets actions: Create activity always, and Send email and Create
  ''' meeting only when it has an Email.
  ''' </summary>
  Public Function GetActions(oEntity As UCClient.dbPacket, sEntityType As String) As UCClient.dbPacket Implements UCClient.Interfaces.IDeviceContacts.GetActions, UCClient.Interfaces.IDeviceCalendar.GetActions, UCClient.Interfaces.IDeviceTasks.GetActions, UCClient.Interfaces.IDeviceMessaging.GetActions
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.GetActions")
    Resume Next
EndProc:
    Dim xActions As New UCClient.dbPacket("Actions")

    If oEntity IsNot Nothing AndAlso Len(oEntity.Id) > 0 Then
      xActions.Append(GetAction(1, "Create activity", "CreatePhoneActivity", ""))

      If Len(oEntity.Value("Email")) > 0 Then
        xActions.Append(GetAction(2, "Send email", "CreateEmail", "Email16"))
        xActions.Append(GetAction(3, "Create meeting", "CreateAppointment", "Calendar16"))
      End If

    End If

    Return xActions

  End Function

  ''' <summary>
  ''' iIndex makes the packet name unique ("Action1", "Action2", ...) within Actions.
  ''' </summary>
  Private Function GetAction(iIndex As Integer, sCommand As String, sAction As String,
                            sPicture As String) As UCClient.dbPacket

    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & "  @  CommonDevice.GetAction")
    Resume Next
EndProc:

    Dim xAction As New UCClient.dbPacket("Action" & iIndex)
    xAction.Value("Text") = sCommand
    xAction.Value("Action") = sAction
    xAction.Value("Picture") = sPicture
    Return xAction

  End Function

  ''' <summary>
  ''' The built-in icon names come from local resources without the server. Other pictures come from
  ''' a file path the server returns.
  ''' </summary>
  Public Function GetPicture(sPicture As String, sState As String) As System.Drawing.Image
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & "  @  devOutlook.GetPicture")
    Resume Next
EndProc:
    Select Case UCase(sPicture)
      Case "ICON", "ICON16"
        Return My.Resources.Outlook16
    End Select

    If Not CheckClient() Then Return Nothing
    Dim sFile As String = m_DeviceSrv.GetPicture(sPicture, sState)
    Dim img As Image = Nothing
    ' An empty path from the server yields Nothing.
    If Len(sFile) > 0 Then img = Image.FromFile(sFile)
    Return img

  End Function

  Public Function Save(sType As String, sEntityId As String, xValues As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.Save, UCClient.Interfaces.IDeviceCalendar.Save, UCClient.Interfaces.IDeviceTasks.Save
    Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  ''' <summary>
  ''' Returns Nothing, not a FAILURE result, when the server is unreachable.
  ''' </summary>
  Public Function Search(sType As String, Filter As UCClient.dbPacket) As UCClient.dbResult
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & "  @  devOutlook.Search")
    Resume Next
EndProc:
    If Not CheckClient() Then Return Nothing

    Return New UCClient.dbResult(UCDatabase.StringToPacket(m_DeviceSrv.Search(sType, Filter.OuterXml)))

  End Function

  ''' <summary>
  ''' When SendEmail is on, only a destination that contains "@" and no inner space is INVALIDEMAIL.
  ''' Example: "a@b" is INVALIDEMAIL, while "a b@c" and "12345" pass.
  ''' </summary>
  Public Function ValidateDestination(sDestination As String, bStyleOnly As Boolean) As UCClient.Interfaces.ValidationResult
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & "  @  devOutlook.ValidateDestination")
    Resume Next
EndProc:
    If IsFalse(m_Config.Value("SendEmail")) Then Return UCClient.Interfaces.ValidationResult.SUCCESS

    If InStr(Trim(sDestination), " ") > 0 Then Return UCClient.Interfaces.ValidationResult.SUCCESS

    If InStr(Trim(sDestination), "@") > 0 Then Return UCClient.Interfaces.ValidationResult.INVALIDEMAIL

    Return UCClient.Interfaces.ValidationResult.SUCCESS

  End Function

  ''' <summary>
  ''' Errors here are kept in m_Error and the log instead of going to DealError, so
  ''' GetProperty("ERROR") can report them.
  ''' </summary>
  Public Function SendMessage(Destination As String, Packet As UCClient.dbPacket) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.SendMessage
    On Error GoTo Err_
    GoTo EndProc
Err_:
    m_Error = Err.Description
    AppendLog("Error: " & m_Error)
    Resume Next
EndProc:
    If Not CheckClient() Then Return Nothing
    Return New UCClient.dbResult(m_DeviceSrv.SendMessage(Destination, Packet.OuterXml))
  End Function

  Public Function SetRead(sEntityType As String, sMessageId As String, bRead As Boolean) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.SetRead
    Return New UCClient.dbResult("FAILURE", "COMMANDNOTSUPPORTED")
  End Function

  Public Function DoAction(sAction As String, sContactId As String) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceContacts.DoAction, UCClient.Interfaces.IDeviceCalendar.DoAction, UCClient.Interfaces.IDeviceTasks.DoAction, UCClient.Interfaces.IDeviceMessaging.DoAction
    Return DoAction(sAction, sContactId, Nothing)
  End Function

  Public Function GetMessages(Filter As UCClient.dbPacket, iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetMessages
    Return GetMessages(Filter, iMaxRows, 1)
  End Function

  Public Function GetPicture(sPicture As String) As System.Drawing.Image Implements UCClient.Interfaces.IDeviceContacts.GetPicture, UCClient.Interfaces.IDeviceCalendar.GetPicture, UCClient.Interfaces.IDeviceTasks.GetPicture, UCClient.Interfaces.IDeviceMessaging.GetPicture
    Return GetPicture(sPicture, "")
  End Function

  Public Function GetThreads(Filter As UCClient.dbPacket, iMaxRows As Integer) As UCClient.dbResult Implements UCClient.Interfaces.IDeviceMessaging.GetThreads
    Return GetThreads(Filter, iMaxRows, 1)
  End Function

  ''' <summary>
  ''' Ensures a ready server proxy, starting or reconnecting the helper when needed, and reports
  ''' whether the server says it is ready.
  ''' </summary>
  Public Function CheckClient() As Boolean
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.CheckClient")
    Resume Next
EndProc:
    ' Waits up to 5 s so only one thread creates the proxy at a time. The semaphore is released on
    ' both paths out.
    If mrSync.WaitOne(5000) Then
      If m_DeviceSrv Is Nothing Then
        If Not InitClient() Then
          mrSync.Release()
          Return False
        End If
      End If
      mrSync.Release()
    ElseIf m_DeviceSrv Is Nothing Then
      Return False
    End If

    ' IsReady is probed with errors skipped, so a dead remote object leaves bReady False instead
    ' of stopping here.
    Dim bReady As Boolean
    On Error Resume Next
    bReady = m_DeviceSrv.IsReady()
    On Error GoTo Err_
    ' A proxy that is not ready is rebuilt, and a fresh server receives the configuration and Load
    ' again, repeating what Initialize and Load did.
    If Not bReady Then
      m_DeviceSrv = Nothing
      If Not InitClient() Then Return False
      bReady = m_DeviceSrv.IsReady()
      If bReady Then
        m_DeviceSrv.Initialize(m_Config.OuterXml)
        m_DeviceSrv.Load()
      End If
    End If

    Return bReady

  End Function

  ''' <summary>
  ''' One permit: at most one thread at a time holds it in CheckClient.
  ''' </summary>
  Private mrSync As New Semaphore(1, 1)
  ''' <summary>
  ''' Connects to the helper server over IPC, starting the helper process when no ready server
  ''' answers, then polls until it is ready.
  ''' </summary>
  Function InitClient() As Boolean
    Dim bReady As Boolean
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlook.InitClient")
    Resume Next
EndProc:
    ' Static flag: a call made while another InitClient is running returns False at once.
    Static running As Boolean = False

    If running Then Return False

    running = True


    ' Client types can be registered only once per process, so registration is skipped when
    ' DeviceSrv is already mapped.
    If System.Runtime.Remoting.RemotingConfiguration.IsRemotelyActivatedClientType(GetType(devOutlookSrv.DeviceSrv)) Is Nothing Then
      Dim channel As New System.Runtime.Remoting.Channels.Ipc.IpcChannel()
      System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(channel, False)

      ' The endpoint name ends with the Windows session Id, so each logged-on session talks to its
      ' own helper.
      System.Runtime.Remoting.RemotingConfiguration.RegisterActivatedClientType(GetType(devOutlookSrv.DeviceSrv), "ipc://OutlookSrv-" & Process.GetCurrentProcess().SessionId)
      System.Runtime.Remoting.RemotingConfiguration.RegisterActivatedClientType(GetType(devOutlookSrv.DeviceConfig), "ipc://OutlookSrv-" & Process.GetCurrentProcess().SessionId)
    End If

    ' First try against an already running server. Any failure leaves m_DeviceSrv Nothing.
    On Error Resume Next
    m_DeviceSrv = New devOutlookSrv.DeviceSrv()

    If Not m_DeviceSrv Is Nothing Then bReady = m_DeviceSrv.IsReady()
    If Not bReady Then m_DeviceSrv = Nothing

    On Error GoTo Err_
    ' A helper that has exited is forgotten and a new one started. WaitForInputIdle waits up to 4
    ' s before the proxy is created again.
    If m_DeviceSrv Is Nothing Then
      If Not m_Process Is Nothing AndAlso m_Process.HasExited Then m_Process = Nothing
      If m_Process Is Nothing Then StartProcess()
      m_Process.WaitForInputIdle(4000)
      m_DeviceSrv = New devOutlookSrv.DeviceSrv()
    End If

    ' Polls IsReady up to five times, one second apart, so a slow start adds about five seconds at
    ' most.
    For i As Integer = 1 To 5
      On Error Resume Next
      bReady = m_DeviceSrv.IsReady()
      On Error GoTo 0
      If bReady Then Exit For
      Thread.Sleep(1000)
    Next

    running = False
    Return bReady

  End Function

  ''' <summary>
  ''' Starts the helper with this process's command line plus -process= and the current process Id.
  ''' </summary>
  Public Shared Sub StartProcess()
    On Error GoTo Err_
    GoTo EndProc
Err_:
    DealError(Err.Description & " @ devOutlookSrv.StartProcess")
    Resume Next
EndProc:
    Dim sArgs As String = Command() & " -process=" & Process.GetCurrentProcess().Id
    ' With -devicesource on the command line a fixed build-output path is started. Otherwise the
    ' helper next to the application is used, its file name suffixed by Is64().
    If InStr(sArgs, "-devicesource", CompareMethod.Text) > 0 Then
      m_Process = Process.Start("c:\source\suite.30\Devices\Outlook\devOutlookSrv\bin\x64\debug\devOutlookSrv.exe", sArgs)
    Else
      m_Process = Process.Start(My.Application.Info.DirectoryPath & "\devOutlookSrv" & Is64() & ".exe", sArgs)
    End If
    ' Gives the new process two seconds before the caller waits for it.
    Thread.Sleep(2000)
  End Sub

  ''' <summary>
  ''' Reports "MISSING" when no server session is available, otherwise the server's State.
  ''' Assignments are ignored.
  ''' </summary>
  Public Property State As String
    Get
      If Not CheckClient() Then Return "MISSING"

      Return m_DeviceSrv.GetProperty("State")

    End Get
    Set(value As String)

    End Set
  End Property

End Class
