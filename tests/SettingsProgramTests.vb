Imports System.Drawing
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The settings window, started on a thread of its own with a message loop, as the program runs it.
''' </summary>
Public Class SettingsWindow
    Implements IDisposable

    Public Window As MivoRa.BannerSettings
    Public LogLinesAtStart As String()
    ''' <summary>
    ''' Set by the window's Shown event, and the constructor waits on it for up to 60 seconds.
    ''' </summary>
    Private ReadOnly Shown As New ManualResetEventSlim
    Private ReadOnly UiThread As Thread

    Public Sub New()
        ' The form is created on the thread that runs its message loop, which is single-threaded
        ' apartment as Windows Forms requires.
        UiThread = New Thread(Sub()
                                  Window = New MivoRa.BannerSettings
                                  AddHandler Window.Shown, Sub() Shown.Set()
                                  Application.Run(Window)
                              End Sub)
        UiThread.SetApartmentState(ApartmentState.STA)
        UiThread.Start()
        Assert.True(Shown.Wait(60000))
        ' Captures the non-empty log lines the window wrote while starting, before any test logs
        ' more.
        LogLinesAtStart = Ui(Function() Log.Lines.Where(Function(l) l <> "").ToArray)
    End Sub

    Public Function Ui(Of T)(Job As Func(Of T)) As T
        ' Invoke runs Job on the UI thread, blocks until it ends, and returns its result as
        ' Object, hence the cast.
        Return DirectCast(Window.Invoke(Job), T)
    End Function

    Public Function Find(Of T As Control)(Name As String) As T
        ' Searches nested controls too. Single throws unless exactly one control has that name.
        Return DirectCast(Window.Controls.Find(Name, True).Single, T)
    End Function

    Public ReadOnly Property Log As RichTextBox
        Get
            Return Find(Of RichTextBox)("LogRTF")
        End Get
    End Property

    ''' <summary>
    ''' The colour of each line of the log, as "text|colour".
    ''' </summary>
    Public Function ColouredLines() As String()
        Return Ui(Function() Log.Lines.Where(Function(l) l <> "").Select(
                      Function(l, i)
                          ' Selecting the first character of line i makes SelectionColor report
                          ' that line's colour, whose Name is, for example, Red or Black.
                          Log.Select(Log.GetFirstCharIndexFromLine(i), 1)
                          Return l & "|" & Log.SelectionColor.Name
                      End Function).ToArray)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing on the UI thread ends Application.Run, and Join waits for that thread to finish.
        Window.Invoke(Sub() Window.Close())
        UiThread.Join()
    End Sub

End Class

Public Class SettingsProgramTests
    Implements IClassFixture(Of SettingsWindow)

    ''' <summary>
    ''' One window serves every test in this class through IClassFixture, and parallel tests are
    ''' disabled for the assembly.
    ''' </summary>
    Private ReadOnly W As SettingsWindow

    Public Sub New(Window As SettingsWindow)
        W = Window
    End Sub

    <Fact>
    Public Sub StartShowsVersionLicencesAndTheFailedServiceCall()
        ' The title ends in a version number written as major.minor.
        Assert.Matches("^Galdero Banner Interface Settings for AMAG Settings \d+\.\d+$", W.Ui(Function() W.Window.Text))
        For Each Name In {"TextFileImportConfiguredLabel", "FaceImportConfiguredLabel", "ErrorEmailerConfiguredLabel"}
            ' Without licences, each of the three labels reads "No License" in red.
            Assert.Equal("No License", W.Ui(Function() W.Find(Of Label)(Name).Text))
            Assert.Equal(Color.Red, W.Ui(Function() W.Find(Of Label)(Name).ForeColor))
        Next
        ' The placeholder icon from the resources is blank, unlike the framework's own.
        Assert.Equal(Color.FromArgb(0, 0, 0, 0), W.Ui(Function() W.Window.Icon.ToBitmap.GetPixel(8, 8)))
        ' The service is told twice that the window started; both calls fail here.
        Assert.Equal(2, W.LogLinesAtStart.Length)
    End Sub

    <Fact>
    Public Sub ASettingsButtonWithoutLicenceSkipsItsDialogAndReloads()
        For Each Button In {"TextFileImportSettingsButton", "FaceImportSettingsButton", "ErrorEmailerSettings"}
            Dim Before = W.ColouredLines.Length
            W.Window.Invoke(Sub()
                                ' The label is blanked before the click, so the later check proves
                                ' the click reloaded it.
                                W.Find(Of Label)("ErrorEmailerConfiguredLabel").Text = ""
                                ' OnClick, as the Face Import button is hidden and PerformClick skips it.
                                GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(W.Find(Of Button)(Button), {EventArgs.Empty})
                            End Sub)
            ' No form other than the settings window is open, so the dialog was skipped.
            Assert.Empty(W.Ui(Function() Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot W.Window).ToArray))
            Assert.Equal("No License", W.Ui(Function() W.Find(Of Label)("ErrorEmailerConfiguredLabel").Text))
            ' The service is asked to reload, twice, in red.
            Assert.Equal({"Red", "Red"}, W.ColouredLines.Skip(Before).Select(Function(l) l.Split("|"c)(1)))
        Next
    End Sub

    <Fact>
    Public Sub LogColoursLinesNamesTheStoppedServiceAndClearsWhenFull()
        W.Window.Invoke(Sub()
                            W.Log.Clear()
                            ' The second argument set to True colours a line red. A message about
                            ' no endpoint listening is logged as "Service is not running".
                            W.Window.Log("plain")
                            W.Window.Log("alarm", True)
                            W.Window.Log("There was no endpoint listening at net.pipe://x", True)
                        End Sub)
        Assert.Equal({"plain|Black", "alarm|Red", "Service is not running|Red"}, W.ColouredLines)

        ' 5001 lines of 99 characters each; the next Log call clears the box first, leaving only
        ' "after".
        W.Window.Invoke(Sub() W.Log.Text = String.Join(vbLf, Enumerable.Repeat(New String("x"c, 99), 5001)))
        W.Window.Invoke(Sub() W.Window.Log("after"))
        Assert.Equal({"after|Black"}, W.ColouredLines)
    End Sub

    <Fact>
    Public Sub TheServicesLogCallReachesTheOpenWindow()
        Dim Line = "from the service " & Guid.NewGuid.ToString
        ' A Log call made from outside the window reaches it asynchronously, so the test polls for
        ' up to 10 seconds for the red line.
        Call New MivoRa.IPCSettings().Log(Line, True)
        Dim Until = Now.AddSeconds(10)
        Do Until W.ColouredLines.Contains(Line & "|Red") OrElse Now > Until
            Thread.Sleep(50)
        Loop
        Assert.Contains(Line & "|Red", W.ColouredLines)
    End Sub

End Class

Public Class FaceImportDialogTests

    <Fact>
    Public Sub OKSavesTheConnectionAndTheDefaultStandsUntilThen()
        Dim Saved As New BannerFaceImport
        ' Deleting the settings file makes LoadSettings fall back to BannerConnectionDefault.
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Galdero Tech", "Banner Interface", "BannerFaceImport.xml"))
        Saved.LoadSettings()
        Assert.Equal(BannerFaceImport.BannerConnectionDefault, Saved.Settings.Settings("BannerConnection", BannerFaceImport.BannerConnectionDefault))

        Saved.Show()
        Dim Box = DirectCast(Saved.Controls.Find("BannerConnectionTextBox", True).Single, TextBox)
        Assert.Equal(BannerFaceImport.BannerConnectionDefault, Box.Text)
        Box.Text = "Data Source=banner.test"
        ' Clicking OK stores the edited connection and sets DialogResult to OK.
        DirectCast(Saved.Controls.Find("OKButton", True).Single, Button).PerformClick()
        Assert.Equal(DialogResult.OK, Saved.DialogResult)
        Saved.Dispose()

        ' A new dialog reads the connection string saved by the previous one.
        Dim Read As New BannerFaceImport
        Read.LoadSettings()
        Assert.Equal("Data Source=banner.test", Read.Settings.Settings("BannerConnection", BannerFaceImport.BannerConnectionDefault))
    End Sub

End Class
