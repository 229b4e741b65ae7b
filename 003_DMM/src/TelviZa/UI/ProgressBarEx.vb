Imports TelviZa.Core
Imports TelviZa.Core.NativeTypes
Imports TelviZa.Core.NativeMethods

Namespace TelviZa.UI

    ''' <summary>
    ''' Erweiterte Fortschrittsanzeige
    ''' </summary>
    ''' <remarks>
    ''' Zeigt den Fortschritt unter Windows 7 zusätzlich in der Taskleiste an
    ''' </remarks>
    Friend NotInheritable Class ProgressBarEx
        Inherits System.Windows.Forms.ProgressBar

        ''' <summary>
        ''' Handler signature for state changes, taking the sender and the new vState.
        ''' </summary>
        Friend Delegate Sub StateChangedHandler(source As Object, State As vState)

        ''' <summary>
        ''' Erzeugt eine Instanz dieser Klasse
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Zustandsänderung auswerten
        ''' </summary>
        Friend Event StateChanged As EventHandler(Of StateChangedEventArgs)

        ''' <summary>
        ''' Zustände der Fortschrittsanzeige
        ''' </summary>
        Friend Enum vState As Integer
            ''' <summary>
            ''' The values are cast straight to TBPFLAG, so they must stay 1, 2, 4 and 8 to match
            ''' the taskbar flags for indeterminate, normal, error and paused.
            ''' </summary>
            Marquee = 1
            Normal = 2
            [Error] = 4
            Paused = 8
        End Enum

        ''' <summary>
        ''' Zustand der Anzeige festlegen
        ''' </summary>
        Private _State As vState = vState.Normal

        ''' <summary>
        ''' Zustand der Fortschrittsanzeige
        ''' </summary>
        Friend Property State As vState
            Get
                ' Below OS major version 6 this always reports Normal, whatever was assigned.
                If Environment.OSVersion.Version.Major < 6 Then Return vState.Normal
                Return _State
            End Get
            Set(value As vState)
                _State = value
                ' The value is stored first because WndProc re-applies _State on every paint.
                ChangeState(_State)
            End Set
        End Property

        ''' <summary>
        ''' Anzeige in der Windows 7 Taskleiste
        ''' </summary>
        Private _W7TrayStatus As Boolean = True

        ''' <summary>
        ''' Anzeige TaskBar
        ''' </summary>
        Friend Property W7TrayStatus As Boolean
            Get
                Return _W7TrayStatus
            End Get
            Set(value As Boolean)
                _W7TrayStatus = value
            End Set
        End Property

        ''' <summary>
        ''' Abfrage / Änderung des eingestellten Minimum
        ''' </summary>
        Friend Shadows Property Minimum As Integer
            Get
                Return MyBase.Minimum
            End Get
            Set(value As Integer)
                MyBase.Minimum = value
                ' The taskbar gets the position relative to Minimum, e.g. Minimum 10, Maximum 110,
                ' Value 60 sends 50 of 100.
                SetProgressValue(CULng(MyBase.Value - MyBase.Minimum), CULng(MyBase.Maximum - MyBase.Minimum))
            End Set
        End Property

        ''' <summary>
        ''' Abfrage / Änderung des eingestellten Maximum
        ''' </summary>
        Friend Shadows Property Maximum As Integer
            Get
                Return MyBase.Maximum
            End Get
            Set(value As Integer)
                MyBase.Maximum = value
                SetProgressValue(CULng(MyBase.Value - MyBase.Minimum), CULng(MyBase.Maximum - MyBase.Minimum))
            End Set
        End Property

        ''' <summary>
        ''' Abfrage / Änderung des Fortschrittwerts
        ''' </summary>
        Friend Shadows Property Value As Integer
            Get
                Return MyBase.Value
            End Get
            Set(value As Integer)
                MyBase.Value = value
                SetProgressValue(CULng(MyBase.Value - MyBase.Minimum), CULng(MyBase.Maximum - MyBase.Minimum))
            End Set
        End Property

        ''' <summary>
        ''' Löst das Ereignis «ändern» aus
        ''' </summary>
        ''' <param name="State">Zu setzender Zustand</param>
        Private Sub ChangeState(ByVal State As vState)
            ' PBM_SETSTATE and the taskbar states need OS major version 6 or later; older systems
            ' keep the plain bar and raise no event.
            If Environment.OSVersion.Version.Major < 6 Then Return
            ' Zustand über PBM_SETSTATE (1040) setzen
            Select Case State
                ' There is no marquee bar state, so the bar is reset to normal and the animation
                ' comes from Style alone.
                Case vState.Marquee
                    ' PBST_NORMAL
                    SendMessage(MyBase.Handle, 1040, 1, 0)
                    ' Marquee einschalten
                    Style = System.Windows.Forms.ProgressBarStyle.Marquee
                Case vState.Normal
                    ' PBST_NORMAL
                    SendMessage(MyBase.Handle, 1040, 1, 0)
                    Style = System.Windows.Forms.ProgressBarStyle.Blocks
                Case vState.[Error]
                    ' PBST_ERROR
                    SendMessage(MyBase.Handle, 1040, 2, 0)
                    Style = System.Windows.Forms.ProgressBarStyle.Blocks
                Case vState.Paused
                    ' PBST_PAUSED
                    SendMessage(MyBase.Handle, 1040, 3, 0)
                    Style = System.Windows.Forms.ProgressBarStyle.Blocks
            End Select

            ' Windows7 kann das Verhalten direkter in der Taskleiste steuern
            If Environment.OSVersion.Version.Minor > 0 Then SetProgressState(CType(State, TBPFLAG))

            ' Feuer Ändern-Ereignis
            RaiseEvent StateChanged(Me, New StateChangedEventArgs(State))
        End Sub


        ''' <summary>
        ''' Carries the state that was applied when StateChanged is raised.
        ''' </summary>
        Friend NotInheritable Class StateChangedEventArgs
            Inherits EventArgs
            Friend ReadOnly State As vState
            Friend Sub New(ByVal State As vState)
                Me.State = State
            End Sub
        End Class

        ''' <summary>
        ''' Window-Prozess-Nachricht verarbeiten
        ''' </summary>
        ''' <param name="m">Windows-Nachricht</param>
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            ' WM_PAINT
            If m.Msg = 15 Then ChangeState(_State)
            ' Because ChangeState runs on every WM_PAINT, StateChanged handlers run on each
            ' repaint, not only on real changes.
            MyBase.WndProc(m)
        End Sub

        '
        ' Methode und Eigenschaft für Windows 7
        '

        ''' <summary>
        ''' Instanz der ITaskbarList3-Schnittstelle
        ''' </summary>
        Private _TaskbarList As ITaskbarList3

        ''' <summary>
        ''' Liefert die Schnittstelle zur Windows7-Taskleiste
        ''' </summary>
        Private ReadOnly Property TaskbarList As ITaskbarList3
            Get
                ' Created on first use and then reused for the lifetime of the control.
                If _TaskbarList Is Nothing Then
                    SyncLock GetType(ProgressBarEx)
                        _TaskbarList = CType(New CTaskbarList, ITaskbarList3)
                        _TaskbarList.HrInit()
                    End SyncLock
                End If
                Return _TaskbarList
            End Get
        End Property

        ''' <summary>
        ''' Bestimmt die aktuelle Aktivitätsanzeige der Fortschrittsanzeige in der Taskleiste
        ''' </summary>
        ''' <param name="state"></param>
        Friend Sub SetProgressState(ByVal state As TBPFLAG)
            ' unter Win7 in der Taskleiste als Zustand anzeigen
            If Environment.OSVersion.Platform <> PlatformID.Win32NT OrElse Environment.OSVersion.Version.Major < 6 OrElse Environment.OSVersion.Version.Minor < 1 Then Return
            ' The taskbar entry belongs to the containing form's window, so nothing happens until
            ' the bar is placed on a form.
            Dim HostForm As System.Windows.Forms.Form = Me.FindForm
            If HostForm Is Nothing Then Return

            TaskbarList.SetProgressState(HostForm.Handle, state)
            ' Assigning Value to itself resends the current position after the state switch;
            ' marquee has no position to send.
            If _State <> vState.Marquee Then Value = Value
        End Sub

        ''' <summary>
        ''' Bestimmt den aktuellen Fortschrittswert in der Taskleiste
        ''' </summary>
        ''' <param name="current"></param>
        ''' <param name="maximum"></param>
        Friend Sub SetProgressValue(ByVal current As ULong, ByVal maximum As ULong)
            ' unter Win7 in der Taskleiste als Zustand anzeigen
            If Environment.OSVersion.Platform <> PlatformID.Win32NT OrElse Environment.OSVersion.Version.Major < 6 OrElse Environment.OSVersion.Version.Minor < 1 Then Return
            ' Marquee shows no position, and sending one would replace the indeterminate display
            ' on the taskbar.
            If _State = vState.Marquee Then Return
            Dim HostForm As System.Windows.Forms.Form = Me.FindForm
            If HostForm Is Nothing Then Return

            TaskbarList.SetProgressValue(HostForm.Handle, current, maximum)
        End Sub

    End Class
End Namespace
