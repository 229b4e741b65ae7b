Imports TelviZa
Imports TelviZa.UI

''' <summary>
''' The LCD panels: each model's panel is found by the name of its device class, as the main window
''' finds it (App.NS &amp; ".UI.LCD." &amp; the class name), and draws; the LCD context menu copies the
''' panel as an image.
''' </summary>
Public Class LcdTests
    Shared Sub New()
        If App.L.AllKeys.Count > 0 Then Return
        Using Stream As Stream = GetType(App).Assembly.GetManifestResourceStream("TelviZa.DMMTool.loc")
            App.L.Load(Stream)
        End Using
    End Sub

    Public Shared ReadOnly Property Models As IEnumerable(Of Object())
        Get
            Return GetType(App).Assembly.GetTypes _
                .Where(Function(T) T.IsSubclassOf(GetType(Devices.Device)) AndAlso Not T.IsAbstract) _
                .Select(Function(T) New Object() {T.Name})
        End Get
    End Property

    Private Shared Function CreateLcd(Model As String) As LCD.LcdBase
        Dim LcdType As Type = GetType(App).Assembly.GetType(App.NS & ".UI.LCD." & Model)
        Assert.NotNull(LcdType)
        Return DirectCast(Activator.CreateInstance(LcdType), LCD.LcdBase)
    End Function

    ''' <summary>
    ''' How many pixels differ from the panel's background, read in its bottom right corner.
    ''' </summary>
    Private Shared Function MarkedPixels(Panel As LCD.LcdBase) As Integer
        Using Image As New Bitmap(Panel.Width, Panel.Height)
            Panel.DrawToBitmap(Image, New Rectangle(0, 0, Panel.Width, Panel.Height))
            Dim Back As Color = Image.GetPixel(Panel.Width - 6, Panel.Height - 6)
            Dim Count As Integer = 0
            For Y As Integer = 4 To Panel.Height - 5
                For X As Integer = 4 To Panel.Width - 5
                    If Image.GetPixel(X, Y).ToArgb <> Back.ToArgb Then Count += 1
                Next
            Next
            Return Count
        End Using
    End Function

    ''' <summary>
    ''' Every model has a panel of its own, which draws without a reading (all segments, greyed)
    ''' and then shows the digits and marks of a frame of its device.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(Models))>
    Public Sub EachModelHasAPanelThatDrawsItsFrames(Model As String)
        Using Panel As LCD.LcdBase = CreateLcd(Model)
            MarkedPixels(Panel)

            Dim Frame As Devices.Device = DirectCast(Activator.CreateInstance(GetType(App).Assembly.GetType(App.NS & ".Devices." & Model), New Object() {New Byte() {}}), Devices.Device)
            Frame.Primary = New Devices.ValueData With {.Value = -12.34, .UnitValue = -0.01234, .RawValue = 1234, .DecimalPos = 2, .Range = "m", .Unit = "V", .IsSet = True}
            Frame.DC = True
            Frame.Auto = True
            Panel.Data = Frame
            Assert.True(MarkedPixels(Panel) > 200, Model & " shows no reading")
        End Using
    End Sub

    ''' <summary>
    ''' The 4075's panel fits a secondary reading into its five digits: 12.34567 Hz shows as 12.346.
    ''' </summary>
    <Fact>
    Public Sub SecondaryReadingIsRoundedToItsFiveDigits()
        Dim Pictures As New List(Of Integer())
        For Each Value As Double In {12.34567, 12.346}
            Using Panel As LCD.LcdBase = CreateLcd("TelviZa_4075"), Image As New Bitmap(Panel.Width, Panel.Height)
                Dim Frame As New Devices.TelviZa_4075(New Byte() {})
                Frame.Primary = New Devices.ValueData With {.Value = 1, .Unit = "V", .IsSet = True}
                Frame.Secondary = New Devices.ValueData With {.Value = Value, .Unit = "Hz", .IsSet = True}
                Panel.Data = Frame
                Panel.DrawToBitmap(Image, New Rectangle(0, 0, Panel.Width, Panel.Height))
                Pictures.Add(Enumerable.Range(0, Image.Width * Image.Height).Select(Function(I) Image.GetPixel(I Mod Image.Width, I \ Image.Width).ToArgb).ToArray)
            End Using
        Next
        Assert.Equal(Pictures(0), Pictures(1))
    End Sub

    ''' <summary>
    ''' LCD context menu, Copy image: the clipboard then holds an image. (Mono's clipboard offers it
    ''' to X as a serialized Bitmap, but does not hand it back to the same process.)
    ''' </summary>
    <Fact>
    Public Sub CopyImagePutsThePanelOnTheClipboard()
        Using Panel As LCD.LcdBase = CreateLcd("TelviZa_2025")
            Clipboard.Clear()
            Assert.False(Clipboard.ContainsImage)
            Panel.ContextMenu.MenuItems(0).PerformClick()
            Assert.True(Clipboard.ContainsImage)
        End Using
    End Sub
End Class
