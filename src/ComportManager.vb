' Keeps a list of opened serial ports for one scanner model over USB and for a Bluetooth serial
' link, and reports changes to a Windows form. Device-change messages, constructor start-up and
' changes to the enable flags all go through UpdatePorts, which starts a thread that rescans with
' WMI and opens, closes or drops ports under one lock. Each Comport's received and Bluetooth-state
' events come back here and are raised on the form's thread when the port asks for it. The
' connected and disconnected events carry the list count at that moment.
Imports System.Threading
Imports System.Management
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Public Class ComportManager

#Region "Device Arrival-Removal"
    ''' <summary>
    ''' Device-type code that the broadcast header carries when the notice is about a port, so the
    ''' larger port structure can be read.
    ''' </summary>
    Private Const DBT_DEVTYP_PORT As UInt32 = 3
    ''' <summary>
    ''' All three of these must appear in a device's first hardware ID before a USB port is taken as
    ''' a scanner.
    ''' </summary>
    Private Const OpticonVID As String = "VID_065A"
    Private Const OpticonPID_2D As String = "PID_A002"
    Private Const OPH_5000Rev As String = "REV_5000"
    ''' <summary>
    ''' Only Win32_PnPEntity instances whose ClassGuid equals this, ignoring case, are looked at by
    ''' the scan.
    ''' </summary>
    Private Const Ports_GUID As String = "{4d36e978-e325-11ce-bfc1-08002be10318}"

    Private Enum DevChangeEvent As UInt32
        DBT_DEVICEARRIVAL = &H8000&
        DBT_DEVICEREMOVECOMPLETE = &H8004&
    End Enum

    <StructLayout(LayoutKind.Sequential)>
    Private Structure DEV_BROADCAST_HDR
        Public dbch_size As UInt32
        Public dbch_devicetype As UInt32
        Public dbch_reserved As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure DEV_BROADCAST_PORT
        Public dbcp_size As UInt32
        Public dbcp_devicetype As UInt32
        Public dbcp_reserved As UInt32
        ''' <summary>
        ''' Inline fixed-size buffer, so a longer port name comes back cut.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)>
        Public dbcp_name As String
    End Structure

#End Region

#Region "Structures"
    ''' <summary>
    ''' A request is a targeted removal of PortName only when bRemove is set and bForceUpdate is
    ''' not; any other combination rescans, and bForceUpdate also drops opened ports the scan no
    ''' longer finds.
    ''' </summary>
    Public Class UpdatePortParams
        Public bForceUpdate As Boolean = False
        Public bRemove As Boolean
        Public PortName As String
        Public Sub New(_bForceUpdate As Boolean, _bRemove As Boolean, _portName As String)
            bRemove = _bRemove
            bForceUpdate = _bForceUpdate
            PortName = _portName
        End Sub
    End Class

    Private Class ConnectedPort
        Public Port As String
        Public Type As PortType
        Public Sub New(_port As String, _type As PortType)
            Port = _port
            Type = _type
        End Sub
    End Class
    Public Class OpenedPort
        Public Com As Comport
        Public Type As PortType
        Public Sub New(_com As Comport, _type As PortType)
            Com = _com
            Type = _type
        End Sub
    End Class

    Public Enum PortType
        PORT_USB
        PORT_BLUETOOTH
    End Enum

#End Region


#Region "Event"

    Public Event ReceivedEvent(sender As Object, e As ReceivedEventArgs)
    Public Event ConnectedEvent(sender As Object, e As ConnectedEventArgs)
    Public Event DisconnectedEvent(sender As Object, e As DisconnectedEventArgs)

#End Region

    ''' <summary>
    ''' Holds OpenedPort items; every read or change in this class happens inside SyncLock
    ''' syncCurrentPorts.
    ''' </summary>
    Private CurrentComports As New ArrayList
    Private syncCurrentPorts As New Object
    Private _UserForm As Form

    Public Sub New(UserForm As Form)
        _UserForm = UserForm
        ' Both enable flags start False, so this first scan adds nothing; switching a flag on
        ' queues a forced rescan.
        UpdatePorts(New UpdatePortParams(False, False, ""))
    End Sub

    Public ReadOnly Property count As Integer
        Get
            SyncLock syncCurrentPorts
                Return CurrentComports.Count
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property openedPorts As ArrayList
        Get
            SyncLock syncCurrentPorts
                ' Shallow copy taken under the lock, so callers can enumerate it freely while the
                ' OpenedPort objects stay shared.
                Return CurrentComports.Clone
            End SyncLock
        End Get
    End Property

#Region "Paramètres"
    Private _enableUsb As Boolean
    Public Property EnableUsb() As Boolean
        Get
            Return _enableUsb
        End Get
        Set(ByVal Value As Boolean)
            If (_enableUsb <> Value) Then
                _enableUsb = Value
                UpdatePorts(New UpdatePortParams(True, False, ""))
            End If
        End Set
    End Property

    Private _enableBluetooth As Boolean
    Public Property EnableBluetooth() As Boolean
        Get
            Return _enableBluetooth
        End Get
        Set(ByVal Value As Boolean)
            If (_enableBluetooth <> Value) Then
                _enableBluetooth = Value
                UpdatePorts(New UpdatePortParams(True, False, ""))
            End If
        End Set
    End Property

#End Region

#Region "Update Ports"
    ''' <summary>
    ''' Reads WParam as the change code and LParam as a pointer to the broadcast data; codes other
    ''' than arrival or removal-complete, and non-port devices, are ignored.
    ''' </summary>
    Public Sub onDeviceChanged(ByRef m As Message)
        Dim newEv As DevChangeEvent = CUInt(m.WParam)
        If newEv = DevChangeEvent.DBT_DEVICEARRIVAL Or newEv = DevChangeEvent.DBT_DEVICEREMOVECOMPLETE Then
            ' The small header is read first to check the device type before reading the longer
            ' port structure.
            Dim hdr As DEV_BROADCAST_HDR = CType(Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_HDR)), DEV_BROADCAST_HDR)
            If hdr.dbch_devicetype = DBT_DEVTYP_PORT Then
                Dim port As DEV_BROADCAST_PORT = CType(Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_PORT)), DEV_BROADCAST_PORT)
                Dim bRemove As Boolean = False
                If newEv = DevChangeEvent.DBT_DEVICEREMOVECOMPLETE Then bRemove = True
                ' An arrival leads to a full rescan; the name is used only to find the port on
                ' removal.
                Call UpdatePorts(New UpdatePortParams(False, bRemove, port.dbcp_name))
            End If
        End If
    End Sub

    Public Sub UpdatePorts(param As UpdatePortParams)
        ' A new thread per request keeps WMI and port opening off the caller's thread; the lock in
        ' UpdateThread makes overlapping requests run one at a time.
        Dim newThread As New Thread(AddressOf UpdateThread)
        newThread.Start(param)
    End Sub

    Private Sub UpdateThread(param As UpdatePortParams)
        SyncLock syncCurrentPorts

            If (param.bRemove = False) Or (param.bForceUpdate) Then
                'On va chercher les scan possible
                Dim possiblePorts As ArrayList = SearchScannerPorts()

                ' A failed WMI query gives Nothing, and then the list is left unchanged, even on a
                ' forced update.
                If possiblePorts IsNot Nothing Then
                    'On commence par vérifier si on a pas un nouveau port
                    For Each possiblePort As ConnectedPort In possiblePorts
                        Dim exist As Boolean = False
                        For Each CurrentPort As OpenedPort In CurrentComports
                            If possiblePort.Port = CurrentPort.Com.portName Then
                                exist = True
                                Exit For
                            End If
                        Next
                        If exist = False Then
                            'le port n'existe pas, on doit le rajouter
                            Try
                                Dim newcom As Comport = New Comport(possiblePort.Port, possiblePort.Type)
                                AddHandler newcom._ReceivedEvent, AddressOf Comport_ReceivedEvent
                                AddHandler newcom._BTChangedEvent, AddressOf Comport_BTChangedEvent
                                newcom.Open()

                                Dim newOpened As New OpenedPort(newcom, possiblePort.Type)
                                CurrentComports.Add(newOpened)

                                Dim e As New ConnectedEventArgs
                                ' Number is the count after the add, e.g. a second scanner gives
                                ' 2.
                                e.Number = CurrentComports.Count
                                e.Port = newcom
                                Call Comport_ConnectedEvent(e)
                            Catch ex As Exception
                            End Try
                        End If
                    Next

                    If param.bForceUpdate Then
                        'On vérifie qu'on a que des ports connectés (c'était plus pour le FORCE)
                        For index As Integer = CurrentComports.Count - 1 To 0 Step -1
                            Dim Current As OpenedPort = CurrentComports(index)
                            Dim exist As Boolean = False
                            For Each possiblePort As ConnectedPort In possiblePorts
                                If possiblePort.Port = Current.Com.portName Then
                                    exist = True
                                    Exit For
                                End If
                            Next
                            If exist = False Then
                                'le port existe pas, on doit l'enlever
                                RemoveHandler Current.Com._ReceivedEvent, AddressOf Comport_ReceivedEvent
                                RemoveHandler Current.Com._BTChangedEvent, AddressOf Comport_BTChangedEvent
                                Current.Com.Close()
                                CurrentComports.RemoveAt(index)

                                Dim e As New DisconnectedEventArgs
                                e.Port = Current.Com
                                ' Count after removal, e.g. dropping one of two ports reports 1.
                                e.Number = CurrentComports.Count
                                Call Comport_DisconnectedEvent(e)
                            End If
                        Next
                    End If
                End If
            Else
                For Each port As OpenedPort In CurrentComports
                    If port.Com.portName = param.PortName Then
                        'port à déconnecter/fermer
                        RemoveHandler port.Com._ReceivedEvent, AddressOf Comport_ReceivedEvent
                        RemoveHandler port.Com._BTChangedEvent, AddressOf Comport_BTChangedEvent
                        port.Com.Close()
                        ' Removing inside For Each is only possible because the loop exits right
                        ' after, before the enumerator moves again.
                        CurrentComports.Remove(port)

                        Dim e As New DisconnectedEventArgs
                        e.Port = port.Com
                        e.Number = CurrentComports.Count
                        Call Comport_DisconnectedEvent(e)

                        Exit For
                    End If
                Next
            End If
        End SyncLock
    End Sub


#End Region

    ''' <summary>
    ''' Returns a ConnectedPort for each matching USB scanner and at most one Bluetooth port, or
    ''' Nothing if any WMI step throws.
    ''' </summary>
    Private Function SearchScannerPorts() As ArrayList
        Dim bHadBluetooth As Boolean = False
        ' Takes the first COM name in the device's display name, e.g. "USB Serial Device (COM5)"
        ' gives "COM5".
        Dim regexCom As New Regex("(COM\d+)")
        Dim Possibleports As New ArrayList
        Try
            Dim pnpClass As New ManagementClass("Win32_PnPEntity")
            Dim instances As ManagementObjectCollection = pnpClass.GetInstances
            For Each mo As ManagementObject In instances
                Dim classGuid As String = CStr(mo("ClassGuid"))
                If classGuid IsNot Nothing AndAlso classGuid.Equals(Ports_GUID, StringComparison.InvariantCultureIgnoreCase) Then
                    Dim deviceId As String = CStr(mo("DeviceID"))
                    Dim hardwareIds As String() = CType(mo("HardwareID"), String())
                    Dim ComName As String = ""
                    Dim s As String = CStr(mo("Name"))
                    If s IsNot Nothing Then
                        'find com number
                        Dim _match As Match = regexCom.Match(s)
                        If _match.Success Then
                            ComName = _match.Value
                        End If
                    End If

                    ' Devices without a COM name, device ID or hardware IDs are never reported.
                    If ComName <> "" And deviceId IsNot Nothing And hardwareIds IsNot Nothing Then
                        ' ElseIf means a USB device is never considered as Bluetooth.
                        If EnableUsb And deviceId.StartsWith("USB") Then
                            'on check si c'est un opticon
                            If hardwareIds(0).Contains(OpticonVID) And hardwareIds(0).Contains(OpticonPID_2D) And hardwareIds(0).Contains(OPH_5000Rev) Then
                                Possibleports.Add(New ConnectedPort(ComName, PortType.PORT_USB))
                            End If

                        ElseIf EnableBluetooth And deviceId.StartsWith("BTHENUM") Then
                            'on check si c'est un "bluetooth modem" avec une adresse bluetooth == 000000000000
                            If Not bHadBluetooth Then
                                ' The Bluetooth address is the fifth "&" part up to the first "_",
                                ' e.g. "A&B&C&D&001122334455_C00000000" gives "001122334455".
                                Dim addr() As String = deviceId.Split("&"c)
                                If addr.Length >= 5 Then
                                    'This is where the actual bluetooth address is stored
                                    Dim addr2 As String = addr(4).Split("_"c)(0)
                                    If addr2 = "000000000000" Then
                                        Possibleports.Add(New ConnectedPort(ComName, PortType.PORT_BLUETOOTH))
                                        bHadBluetooth = True 'Une software alerte se produit si on essaye d'avoir un 2e port bluetooth
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
                ' Disposal only runs when no exception occurs; after an error the catch returns
                ' Nothing without disposing.
                mo.Dispose()
            Next
            instances.Dispose()
            pnpClass.Dispose()
        Catch ex As Exception
            Possibleports = Nothing
        End Try

        Return Possibleports
    End Function

#Region "Com und Event"


    Private Sub Comport_ReceivedEvent(e As ReceivedEventArgs)
        ' The port chooses: a blocking Invoke onto the form's thread, or raising on the thread
        ' that delivered the data.
        If e.EventInUiThread Then
            _UserForm.Invoke(New delegateReceivedEventInUiThread(AddressOf ReceivedEventInUiThread), e)
        Else
            RaiseEvent ReceivedEvent(Me, e)
        End If
    End Sub

    Private Delegate Sub delegateReceivedEventInUiThread(e As ReceivedEventArgs)
    Private Sub ReceivedEventInUiThread(e As ReceivedEventArgs)
        RaiseEvent ReceivedEvent(Me, e)
    End Sub


    Private Sub Comport_ConnectedEvent(e As ConnectedEventArgs)
        ' Connect and disconnect events always reach handlers on the form's thread; the calling
        ' thread, which holds the lock, does not wait for them, so handlers may read the list.
        _UserForm.BeginInvoke(New delegateConnectedEventInUiThread(AddressOf ConnectedEventInUiThread), e)
    End Sub

    Private Delegate Sub delegateConnectedEventInUiThread(e As ConnectedEventArgs)
    Private Sub ConnectedEventInUiThread(e As ConnectedEventArgs)
        RaiseEvent ConnectedEvent(Me, e)
    End Sub

    Private Sub Comport_BTChangedEvent(e As BTChangedEventArgs)
        ' Blocks until the form's thread has updated the list and raised the event.
        _UserForm.Invoke(New delegateBTChangedEventInUiThread(AddressOf BTChangedEventInUiThread), e)
    End Sub

    Private Delegate Sub delegateBTChangedEventInUiThread(e As BTChangedEventArgs)
    ''' <summary>
    ''' Runs on the form's thread and raises ConnectedEvent or DisconnectedEvent right away, still
    ''' inside the lock.
    ''' </summary>
    Private Sub BTChangedEventInUiThread(e As BTChangedEventArgs)
        SyncLock syncCurrentPorts
            If e.bConnected Then
                'mettre dans les connecté et firer connected

                Dim newEvent As New ConnectedEventArgs
                Dim newOpened As New OpenedPort(e.Port, e.Port.PortType)
                ' Skips the add when a scan has already listed this port name, yet the event is
                ' still raised with the current count.
                If Not CurrentComports.Cast(Of OpenedPort).Any(Function(p) p.Com.portName = e.Port.portName) Then CurrentComports.Add(newOpened)
                newEvent.Port = e.Port
                newEvent.Number = CurrentComports.Count
                RaiseEvent ConnectedEvent(Me, newEvent)

            Else
                'removed from connected and fire disconnected
                Dim RemoveEvent As New DisconnectedEventArgs
                ' Only the list entry goes; the Comport stays open with its handlers attached, so
                ' a later connect notice from it can add it back.
                For Each port As OpenedPort In CurrentComports
                    If port.Com.portName = e.Port.portName Then
                        CurrentComports.Remove(port)
                        Exit For
                    End If
                Next
                RemoveEvent.Port = e.Port
                RemoveEvent.Number = CurrentComports.Count
                RaiseEvent DisconnectedEvent(Me, RemoveEvent)
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Like the connect path, this queues the event and returns at once, so the scanning thread
    ''' keeps the lock only for its own work.
    ''' </summary>
    Private Sub Comport_DisconnectedEvent(e As DisconnectedEventArgs)
        _UserForm.BeginInvoke(New delegateDisconnectedEventInUiThread(AddressOf DisconnectedEventInUiThread), e)
    End Sub

    Private Delegate Sub delegateDisconnectedEventInUiThread(e As DisconnectedEventArgs)
    Private Sub DisconnectedEventInUiThread(e As DisconnectedEventArgs)
        RaiseEvent DisconnectedEvent(Me, e)
    End Sub

#End Region


End Class
