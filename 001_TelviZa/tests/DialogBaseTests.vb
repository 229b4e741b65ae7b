Imports TelviZa
Imports TelviZa.Core
Imports TelviZa.UI

''' <summary>
''' 001's DialogBase: it hands the latest reading to the open dialog, and OK closes the dialog only
''' when OnValidate agrees.
''' </summary>
Public Class DialogBaseTests
    Implements IDisposable

    Private ReadOnly OldFrame As Devices.Device = App.LastFrame

    Shared Sub New()
        If App.L.AllKeys.Count > 0 Then Return
        Using Stream As Stream = GetType(App).Assembly.GetManifestResourceStream("TelviZa.DMMTool.loc")
            App.L.Load(Stream)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.LastFrame = OldFrame
    End Sub

    ''' <summary>
    ''' A dialog whose OnValidate answers as told.
    ''' </summary>
    Private NotInheritable Class CheckedDialog
        Inherits DialogBase
        Friend Valid As Boolean
        Protected Overrides Function OnValidate() As Boolean
            Return Valid
        End Function
    End Class

    Private Shared Function Frame(Value As Double, Range As String, UnitValue As Double) As Devices.Device
        Dim Device As New Devices.TelviZa_2025(New Byte() {})
        Device.Primary = New Devices.ValueData With {.Value = Value, .Range = Range, .Unit = "V", .UnitValue = UnitValue, .IsSet = True}
        Return Device
    End Function

    ''' <summary>
    ''' Runs the message loop until the condition holds, for at most two seconds.
    ''' </summary>
    Private Shared Function PumpUntil(Condition As Func(Of Boolean)) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(2)
        Do
            Application.DoEvents()
            If Condition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While Date.Now < Until
        Return False
    End Function

    ''' <summary>
    ''' Advanced > Alert shows the current reading, and follows it while the dialog is open.
    ''' </summary>
    <Fact>
    Public Sub OpenDialogShowsTheLatestReading()
        App.LastFrame = Frame(12.5, "m", 0.0125)
        Using Dialog As New AlertDialog
            Dialog.Show()
            Dim First As String = DataStore.ValueToString(12.5, "m", "V")
            Assert.True(PumpUntil(Function() RunningProgram.All(Of Label)(Dialog).Any(Function(L) L.Text = First)), "no " & First)

            App.LastFrame = Frame(-3, "", -3)
            Dim Second As String = DataStore.ValueToString(-3, "", "V")
            Assert.True(PumpUntil(Function() RunningProgram.All(Of Label)(Dialog).Any(Function(L) L.Text = Second)), "no " & Second)
        End Using
    End Sub

    ''' <summary>
    ''' OK with a failed OnValidate leaves the dialog open and without a result; with a passed one it
    ''' closes it with OK.
    ''' </summary>
    <Fact>
    Public Sub FailedValidationKeepsTheDialogOpen()
        Using Dialog As New CheckedDialog
            Dialog.Show()
            Application.DoEvents()
            Dim Ok As Button = RunningProgram.All(Of Button)(Dialog).Single(Function(B) B.Text = App.L("TriggerDialogs.Ok"))

            Ok.PerformClick()
            Application.DoEvents()
            Assert.True(Dialog.Visible)
            Assert.Equal(DialogResult.None, Dialog.DialogResult)

            Dialog.Valid = True
            Ok.PerformClick()
            Application.DoEvents()
            Assert.Equal(DialogResult.OK, Dialog.DialogResult)
            Assert.False(Dialog.Visible)
        End Using
    End Sub
End Class
