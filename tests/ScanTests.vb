Imports System.IO
Imports System.Xml

''' <summary>
''' The start's jobs, run through Program.Main as the command line runs them. They share the
''' console, the CustomFolders setting and gSkipSystem, so xunit runs them one at a time.
''' </summary>
Public Class ScanTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh folder under the temp path, named with a GUID in "N" form (32 hex
    ''' digits, no dashes), so tests never see each other's files.
    ''' </summary>
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "udctest-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly mSavedFolders As String = MyGlobal.GetSetting(ENUM_SETTINGS.CustomFolders, "")

    Public Sub New()
        Directory.CreateDirectory(mDir)
        ' Every test starts with no custom folders; tests that need some save their own list.
        MyGlobal.SaveSetting(ENUM_SETTINGS.CustomFolders, "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MyGlobal.SaveSetting(ENUM_SETTINGS.CustomFolders, mSavedFolders)
        ' The recursive delete also removes the subfolders and files made by MakeFile.
        Directory.Delete(mDir, True)
    End Sub

    ''' <summary>
    ''' sPath is relative to mDir; parent folders are created first, and the full path is returned
    ''' so callers can pass it as the request file or take its folder.
    ''' </summary>
    Private Function MakeFile(ByVal sPath As String, ByVal sText As String) As String
        sPath = Path.Combine(mDir, sPath)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllText(sPath, sText)
        Return sPath
    End Function

    ''' <summary>Runs the start with the request as its last argument; returns stdout and stderr.</summary>
    Private Function Run(ByVal sRequest As String, ByVal ParamArray args() As String) As String()
        Dim oOut As New StringWriter, oErr As New StringWriter
        ' The real writers are kept so the Finally block can restore them even when Main throws;
        ' otherwise later output would go into this test's StringWriter.
        Dim oldOut As TextWriter = Console.Out, oldErr As TextWriter = Console.Error
        Console.SetOut(oOut)
        Console.SetError(oErr)
        Try
            ' The request path always goes last because Main reads args(args.Length - 1); for
            ' example, Run(x, "/skipsystem") passes {"/skipsystem", "<mDir>\request.xml"}. With no
            ' extra argument, args(0) is the path, so gSkipSystem is set back to False.
            Program.Main(args.Concat({MakeFile("request.xml", sRequest)}).ToArray)
        Finally
            Console.SetOut(oldOut)
            Console.SetError(oldErr)
        End Try
        Return {oOut.ToString, oErr.ToString}
    End Function

    Private Function Scan(ByVal sRequest As String, ByVal ParamArray args() As String) As XmlDocument
        Dim oDoc As New XmlDocument
        ' Only stdout is parsed; if the scan printed an error instead, stdout is empty and LoadXml
        ' throws, which fails the test.
        oDoc.LoadXml(Run(sRequest, args)(0))
        Return oDoc
    End Function

    Private Function FoundNames(ByVal oDoc As XmlDocument) As String()
        ' Backslashes become slashes so GetFileName takes the last part on any platform; sorting
        ' makes the comparison independent of scan order.
        Return oDoc.SelectNodes("//f").Cast(Of XmlNode).Select(Function(n) Path.GetFileName(n.InnerText.Replace("\", "/"))).OrderBy(Function(s) s).ToArray
    End Function

    <Fact>
    Public Sub ScanReportsFilesByLocAndRegistryValues()
        MakeFile("Prog1\bin\app.exe", "abc")
        MakeFile("Prog2\bin\app.exe", "abcdef")
        ' The request's %UDCTEST% then points at this test's folder.
        Environment.SetEnvironmentVariable("UDCTEST", mDir)
        ' The key name holds "&" to check escaping both ways: the request carries it as &amp; and
        ' the report must give it back as "&".
        Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\WellavioUDC&Test")
            oKey.SetValue("Version", "2.5 & up")
        End Using
        Try
            Dim oDoc As XmlDocument = Scan("<fhprograms><p id=""5""><fp><fn>app.exe</fn><loc>%UDCTEST%\Prog*\bin</loc></fp>" &
                "<reg><k hive=""hkcu"" key=""Software\WellavioUDC&amp;Test""><v name=""Version""/><v name=""Missing &lt;&quot;&gt;""/></k>" &
                "<k hive=""hkcu"" key=""Software\WellavioUDCNoKey""><v name=""Version""/></k><k hive=""hku"" key=""Software""><v name=""x""/></k></reg></p>" &
                "<p id=""6""><fp><fn>none.exe</fn><loc>%UDCTEST%\Prog*\bin</loc></fp></p></fhprograms>")

            Assert.Equal(CStr(Environment.OSVersion.Version.Major), oDoc.SelectSingleNode("/fhscan/system/major").InnerText)
            ' Program 6 finds no file and has no registry part, so the test expects it to be left
            ' out.
            Assert.Equal({"5"}, oDoc.SelectNodes("/fhscan/p/@id").Cast(Of XmlNode).Select(Function(n) n.Value).ToArray)
            ' 3 and 6 are the byte lengths of "abc" and "abcdef", one for each Prog* folder the
            ' wildcard matches.
            Assert.Equal({"3", "6"}, oDoc.SelectNodes("//pr/len").Cast(Of XmlNode).Select(Function(n) n.InnerText).OrderBy(Function(s) s).ToArray)
            ' The absent key and the hku key are expected to produce no k element.
            Assert.Equal(1, oDoc.SelectNodes("//preg/k").Count)
            Assert.Equal("Software\WellavioUDC&Test", oDoc.SelectSingleNode("//preg/k/@key").Value)
            Assert.Equal("2.5 & up", oDoc.SelectSingleNode("//preg/k/v[@name='Version']").InnerText)
            ' The value name is the decoded form of &lt;&quot;&gt;; a value that does not exist is
            ' expected with empty text.
            Assert.Equal("", oDoc.SelectSingleNode("//preg/k/v[@name='Missing <"">']").InnerText)
        Finally
            ' Runs even when an assertion fails, so the test key never stays in the user's
            ' registry.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKey("Software\WellavioUDC&Test")
        End Try
    End Sub

    <Fact>
    Public Sub CustomFoldersAreSearchedAsTheirFlagsSay()
        MakeFile("A\sub\a.dat", "")
        MakeFile("B\Vendor\App\b.dat", "")
        MakeFile("C\c.dat", "")
        MakeFile("C\sub\csub.dat", "")
        MakeFile("D\d.dat", "")
        ' The entries are joined with Chr(13), the separator Main uses: A is recursive, B
        ' intelligent, C folder-only, D has no flag, and the last folder does not exist.
        MyGlobal.SaveSetting(ENUM_SETTINGS.CustomFolders, Join({Path.Combine(mDir, "A") & "|R", Path.Combine(mDir, "B") & "|I",
            Path.Combine(mDir, "C") & "|F", Path.Combine(mDir, "D"), Path.Combine(mDir, "missing") & "|F"}, Chr(13)))

        Dim oDoc As XmlDocument = Scan("<fhprograms><p id=""1""><fp><fn>*.dat</fn><fn>sub\c*.dat</fn><pfloc>Vendor\App</pfloc></fp></p></fhprograms>")

        ' d.dat is expected to be missed because D has no flag, and the missing folder must not
        ' stop the scan.
        Assert.Equal({"a.dat", "b.dat", "c.dat", "csub.dat"}, FoundNames(oDoc))
    End Sub

    <Fact>
    Public Sub SkipSystemReportsMajor999()
        Dim oDoc As XmlDocument = Scan("<fhprograms/>", "/skipsystem")
        Assert.Equal("999", oDoc.SelectSingleNode("/fhscan/system/major").InnerText)
    End Sub

    <Fact>
    Public Sub MalformedRequestPrintsErrorAndEmptyRequestPrintsNothing()
        Dim sOut() As String = Run("<fhprograms><p")
        Assert.Equal("", sOut(0))
        ' The truncated XML must leave stdout empty and put only the error message on stderr.
        Assert.Equal("Error processing data from the wellavio.com server.", sOut(1).Trim)

        sOut = Run("")
        ' Main still calls WriteLine on the empty report, so stdout holds only a newline and is
        ' trimmed.
        Assert.Equal("", sOut(0).Trim)
        Assert.Equal("", sOut(1))
    End Sub

    <Fact>
    Public Sub ScanTimeIsItsSecondsPlusAddTimeWithThreeDecimals()
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(New Scanner().DoScan("<fhprograms/>", 12.3456789))
        Dim sTime As String = oDoc.DocumentElement.GetAttribute("time")
        Assert.Matches("^\d+\.\d{1,3}$", sTime)
        ' The lower bound 12.345 accepts 12.3456789 either rounded or cut to three decimals;
        ' InvariantCulture matches the "." the pattern demands.
        Assert.InRange(Double.Parse(sTime, Globalization.CultureInfo.InvariantCulture), 12.345, 20)

        Dim Sw As New Stopwatch
        Threading.Thread.Sleep(100)
        ' 0.09 rather than 0.1 leaves room for sleep and timer granularity.
        Assert.InRange(Sw.ElapsedTime, 0.09, 5)
    End Sub

    ''' <summary>Runs "/folder FOLDER" and answers the dialog by checking sRadio and clicking sButton.</summary>
    Private Sub AddFolder(ByVal sFolder As String, ByVal sRadio As String, ByVal sButton As String)
        ' ShowDialog blocks Main, so the timer's ticks, handled by the dialog's message loop, do
        ' the answering.
        Using oTimer As New Timer With {.Interval = 200}
            AddHandler oTimer.Tick, Sub()
                                        Dim oForm As Form = Application.OpenForms.OfType(Of frmFolderOptions).FirstOrDefault
                                        ' The dialog may not be open yet on an early tick, so
                                        ' polling continues.
                                        If oForm Is Nothing Then Return
                                        ' Stopped before clicking so the dialog is answered only
                                        ' once.
                                        oTimer.Stop()
                                        DirectCast(oForm.Controls.Find(sRadio, True)(0), RadioButton).Checked = True
                                        DirectCast(oForm.Controls.Find(sButton, True)(0), Button).PerformClick()
                                    End Sub
            oTimer.Start()
            Program.Main({"/folder", sFolder})
        End Using
    End Sub

    <Fact>
    Public Sub FolderOptionsAddsTheChosenFolderAndCancelAddsNothing()
        MyGlobal.SaveSetting(ENUM_SETTINGS.CustomFolders, "first|F")
        Dim sFolder As String = Path.GetDirectoryName(MakeFile("F\f.dat", ""))

        ' The asserted string shows that Radio2 with OK must append the folder with "|I", after a
        ' Chr(13).
        AddFolder(sFolder, "Radio2", "btnOK")
        Assert.Equal("first|F" & Chr(13) & sFolder & "|I", MyGlobal.GetSetting(ENUM_SETTINGS.CustomFolders, ""))
        Assert.Equal({"f.dat"}, FoundNames(Scan("<fhprograms><p id=""1""><fp><fn>*.dat</fn></fp></p></fhprograms>")))

        ' Cancel reaches Case Else in Main, which returns before saving, so the setting stays
        ' unchanged.
        AddFolder(Path.Combine(mDir, "G"), "Radio3", "btnCancel")
        Assert.Equal("first|F" & Chr(13) & sFolder & "|I", MyGlobal.GetSetting(ENUM_SETTINGS.CustomFolders, ""))
    End Sub
End Class
