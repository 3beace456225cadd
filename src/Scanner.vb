' Scans the local machine for program files and registry values listed in an XML request, and
' returns an XML report built from the findings. DoScan first rebuilds two folder lists from the
' custom-folders setting, then parses the request and calls ProcessProgram for each program node.
' ProcessProgram passes file patterns and candidate folders to ProcessFile, and passes registry
' keys to ProcessReg. DoScan then wraps all fragments with an elapsed time, the client version and
' the GetSystemSpecs block. ProcessProgram and ProcessFile read mCustomFolders and
' mProgramFileFolders, so they depend on DoScan having filled those lists first.
Imports System.Globalization
Imports System.Text
Imports System.Web
Imports System.Runtime.InteropServices
Imports Wellavio.UDC.MyGlobal
Imports Microsoft.Win32
Imports System.Xml

Public Class Scanner

    ''' <summary>
    ''' Folders from the setting that ProcessFile searches for every program's files, in addition to
    ''' that program's own candidate paths.
    ''' </summary>
    Protected mCustomFolders As ArrayList

    Protected mProgramFileFolders As ArrayList

    ''' <summary>
    ''' Holds the wrapped error from a DoScan call whose request could not be parsed as XML.
    ''' </summary>
    Protected mError As Exception

    ''' <summary>
    ''' Sequential layout with fixed-size strings of 32 and 128 characters, matching the buffers of
    ''' the native display-device record.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure DisplayDevice
        Public cb As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public DeviceName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> _
        Public DeviceString As String
        Public StateFlag As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> _
        Public DeviceID As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> _
        Public DeviceKey As String
    End Structure

    ''' <summary>
    ''' Ansi marshalling of the fixed strings; a nonzero return means a device exists at the index
    ''' iModeNum.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Ansi)> _
    Public Shared Function EnumDisplayDevices(ByVal lpDevice As String, ByVal iModeNum As Integer, ByRef lpDisplayDevice As DisplayDevice, ByVal dwFlag As Integer) As Integer
    End Function

    Public ReadOnly Property ErrorScan() As Exception
        Get
            Return mError
        End Get
    End Property

    ''' <summary>
    ''' AddTime is added to the measured time before it is reported. An empty request returns ""
    ''' without touching the folder lists, and a malformed request returns "" and sets ErrorScan.
    ''' </summary>
    Public Function DoScan(ByVal sXML As String, ByVal AddTime As Double) As String
        Dim Sw As New Stopwatch
        If sXML.Length = 0 Then Return ""
        Dim sVals As New StringBuilder
        Dim sVal As String
        Dim dNum As NumberFormatInfo, oXML As XmlNodeList, oXML2 As XmlNode
        Try
            Dim oXMLDoc As New XmlDocument
            mCustomFolders = New ArrayList

            mProgramFileFolders = New ArrayList

            For Each s As String In Split(MyGlobal.GetSetting(ENUM_SETTINGS.CustomFolders, ""), Chr(13))
                sVal = s
                If sVal.Contains("|") Then
                    If sVal.EndsWith("|R") Then

                        sVal = sVal.Substring(0, sVal.IndexOf("|"))
                        If IO.Directory.Exists(sVal) Then
                            mCustomFolders.Add(sVal)
                            Try

                                ' When any subfolder is denied, GetDirectories throws, so after
                                ' the message box none of the subfolders are added, although the
                                ' root already has been.
                                mCustomFolders.AddRange(IO.Directory.GetDirectories(sVal, "*.*", IO.SearchOption.AllDirectories))
                            Catch ex As System.UnauthorizedAccessException
                                MsgBox(ex.Message)
                            End Try
                        End If
                    ElseIf sVal.EndsWith("|I") Then
                        sVal = sVal.Substring(0, sVal.IndexOf("|"))
                        If IO.Directory.Exists(sVal) Then
                            mCustomFolders.Add(sVal)
                            mProgramFileFolders.Add(sVal)
                        End If
                    Else
                        sVal = sVal.Substring(0, sVal.IndexOf("|"))
                        If IO.Directory.Exists(sVal) Then mCustomFolders.Add(sVal)

                    End If
                End If

            Next

            ' Malformed XML throws an XmlException here, which the handler below turns into
            ' ErrorScan.
            oXMLDoc.LoadXml(sXML)

            ' Only p nodes directly under the fhprograms root are processed; a program with no
            ' findings returns "" and adds nothing.
            oXML = oXMLDoc.SelectNodes("/fhprograms/p")

            For Each oXML2 In oXML
                sVal = ProcessProgram(oXML2)

                If sVal.Length <> 0 Then
                    sVals.Append(sVal)
                End If

            Next
            oXMLDoc = Nothing

            dNum = NumberFormatInfo.InvariantInfo

            Dim tStr As String
            ' Uses the invariant culture, so the decimal separator is "." in every locale.
            tStr = Convert.ToString(Sw.ElapsedTime + AddTime, dNum)

            ' Truncates to three decimals: for "12.3456789" the separator is at index 2, so 6
            ' characters are kept, giving "12.345". With fewer than three decimals Substring
            ' throws, and the full string is kept.
            If tStr.IndexOf(dNum.CurrencyDecimalSeparator) > 0 Then
                Try
                    tStr = tStr.Substring(0, tStr.IndexOf(dNum.CurrencyDecimalSeparator) + 4)
                Catch ex As Exception
                End Try
            End If
            Return "<fhscan time=""" & tStr & """ clientversion=""" & Application.ProductVersion.Replace(".0.0", "") & """>" & vbCrLf & GetSystemSpecs() & sVals.ToString & vbCrLf & "</fhscan>"
        Catch ex As XmlException
            mError = New Exception("Error processing data from the wellavio.com server.")
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' For each fp child, collects the fn file patterns and the candidate folders, then appends one
    ''' ProcessFile result. Each reg key becomes one ProcessReg result. Output is wrapped in a p
    ''' element only when something was found.
    ''' </summary>
    Private Function ProcessProgram(ByRef oXML As XmlNode) As String
        Dim sVals As New StringBuilder
        ' On major versions below 5, a %SYSTEMDRIVE% left unexpanded is replaced by the drive of
        ' %WINDIR%, for example "C:".
        Dim bIsOldOS As Boolean = (Environment.OSVersion.Version.Major < 5)
        ' Presence of the ProgramFiles(x86) variable is taken to mean a 64-bit system; an absent
        ' variable returns Nothing, which compares equal to "".
        Dim bIsX64 As Boolean = (Environment.GetEnvironmentVariable("ProgramFiles(x86)") <> "")

        Dim oProg As XmlNode, oLoc2 As XmlNode
        Dim oFiles As ArrayList, oPaths As ArrayList, sPath As String, oLoc As XmlNode, oPFLoc As XmlNode

        For Each oProg In oXML.SelectNodes("fp")
            oFiles = New ArrayList
            For Each oLoc In oProg.SelectNodes("fn")
                oFiles.Add(oLoc.InnerText)
            Next
            oPaths = New ArrayList
            For Each oLoc In oProg.SelectNodes("loc")
                sPath = Environment.ExpandEnvironmentVariables(oLoc.InnerText)
                If bIsOldOS Then sPath = sPath.Replace("%SYSTEMDRIVE%", Environment.ExpandEnvironmentVariables("%WINDIR%").Substring(0, 2))

                oPaths.Add(sPath)
            Next

            ' Each pfloc gives one path under Program Files, one under ProgramFiles(x86) on 64-bit
            ' systems, and one under each I-flagged folder.
            For Each oPFLoc In oProg.SelectNodes("pfloc")
                oPaths.Add(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), oPFLoc.InnerText))
                If bIsX64 Then oPaths.Add(IO.Path.Combine(Environment.GetEnvironmentVariable("ProgramFiles(x86)"), oPFLoc.InnerText))
                For Each sInstalledDrive As String In mProgramFileFolders
                    oPaths.Add(IO.Path.Combine(sInstalledDrive, oPFLoc.InnerText))
                Next
            Next
            ' Because there is one ProcessFile call per fp, the custom folders are searched again
            ' for every fp.
            sVals.Append(ProcessFile(DirectCast(oFiles.ToArray(GetType(String)), String()), DirectCast(oPaths.ToArray(GetType(String)), String())))

        Next

        Dim oReg As XmlNode
        ' Each k node needs hive and key attributes, and each v node needs a name attribute; a
        ' missing attribute raises an exception that DoScan does not catch.
        For Each oReg In oXML.SelectNodes("reg")
            For Each oLoc In oReg.SelectNodes("k")
                Dim oVals As New ArrayList
                For Each oLoc2 In oLoc.SelectNodes("v")
                    oVals.Add(oLoc2.Attributes("name").Value)

                Next
                sVals.Append(ProcessReg(oLoc.Attributes("hive").Value, oLoc.Attributes("key").Value, DirectCast(oVals.ToArray(GetType(String)), String())))
            Next
        Next
        If sVals.Length > 0 Then

            ' The id is taken from the node's first attribute, whatever its name.
            sVals.Insert(0, "<p id=""" & oXML.Attributes(0).Value & """>" & vbCrLf)
            sVals.AppendLine("</p>")

            Return sVals.ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Hive names are matched case-insensitively. An unknown hive, or a key that is missing or
    ''' cannot be opened, gives "". The key is opened read-only.
    ''' </summary>
    Private Function ProcessReg(ByVal sHive As String, ByVal sKey As String, ByVal sValues() As String) As String
        Dim oStart As RegistryKey
        Select Case sHive.ToLower
            Case "hklm"
                oStart = Registry.LocalMachine
            Case "hkcu"
                oStart = Registry.CurrentUser
            Case "hkcr"
                oStart = Registry.ClassesRoot
            Case Else
                Return ""
        End Select
        Dim oKey As RegistryKey
        Try
            oKey = oStart.OpenSubKey(sKey, False)
            If oKey Is Nothing Then Return ""
        Catch ex As Exception
            Return ""
        End Try
        Dim s As String, sVals As New StringBuilder, sVal As String
        sVals.AppendLine("<preg>")
        sVals.AppendLine("<k hive=""" & sHive & """ key=""" & HttpUtility.HtmlEncode(sKey) & """>")
        ' Empty names are skipped. A missing value gives Nothing, which CStr turns into "", so the
        ' v element is empty. A value that CStr cannot convert falls into the handler, which also
        ' writes an empty element.
        For Each s In sValues
            If s <> "" Then
                Try
                    sVal = CStr(oKey.GetValue(s))
                    sVals.AppendLine("<v name=""" & HttpUtility.HtmlEncode(s) & """>" & HttpUtility.HtmlEncode(sVal) & "</v>")

                Catch ex As Exception
                    sVals.AppendLine("<v name=""" & HttpUtility.HtmlEncode(s) & """></v>")
                End Try
            End If
        Next
        sVals.AppendLine("</k>")
        sVals.AppendLine("</preg>")
        ' Only this path needs Close, because the early returns happen before any key is open.
        oKey.Close()
        Return sVals.ToString
    End Function

    ''' <summary>
    ''' Each candidate path, which may contain wildcard segments, is expanded by FindFolders; paths
    ''' that fail are silently skipped. Every folder is then searched at top level only for each
    ''' file pattern, and each match adds one pr record. A folder that appears twice is reported
    ''' twice.
    ''' </summary>
    Private Function ProcessFile(ByVal oFiles() As String, ByVal oPaths() As String) As String
        Dim oPath As String, oFile As String
        Dim sVals As New StringBuilder
        Dim oFolders As New ArrayList
        For Each oPath In oPaths
            Try
                oFolders.AddRange(FindFolders("", oPath))
            Catch ex As Exception
            End Try

        Next
        oFolders.AddRange(mCustomFolders)

        Dim oFolder As String, oFiles2() As String, fi As FileVersionInfo
        For Each oFolder In oFolders
            For Each oFile In oFiles

                Try
                    oFiles2 = IO.Directory.GetFiles(oFolder, oFile, IO.SearchOption.TopDirectoryOnly)
                Catch ex As Exception
                    oFiles2 = New String() {}
                End Try
                For Each s As String In oFiles2
                    fi = FileVersionInfo.GetVersionInfo(s)
                    sVals.AppendLine("<pr>")
                    sVals.AppendLine("<f>" & HttpUtility.HtmlEncode(fi.FileName) & "</f>")
                    sVals.AppendLine("<fv>" & CleanData(fi.FileVersion) & "</fv>")
                    ' Always four dotted numbers, which are zeros when the file has no version
                    ' resource.
                    sVals.AppendLine("<fvr>" & fi.FileMajorPart & "." & fi.FileMinorPart & "." & fi.FileBuildPart & "." & fi.FilePrivatePart & "</fvr>")

                    sVals.AppendLine("<pv>" & CleanData(fi.ProductVersion) & "</pv>")
                    sVals.AppendLine("<pvr>" & fi.ProductMajorPart & "." & fi.ProductMinorPart & "." & fi.ProductBuildPart & "." & fi.ProductPrivatePart & "</pvr>")
                    sVals.AppendLine("<len>" & FileLen(s) & "</len>")
                    sVals.AppendLine("</pr>")
                Next


            Next
        Next

        Return sVals.ToString


    End Function

    ''' <summary>
    ''' Encodes to ASCII, where non-ASCII characters become "?", turns control bytes below 32 into
    ''' spaces, then HTML-encodes the result. Empty strings and Nothing are returned unchanged.
    ''' </summary>
    Private Function CleanData(ByVal s As String) As String

        If s <> "" Then
            Dim asciiEncoding As New ASCIIEncoding()
            Dim bArray As Byte() = asciiEncoding.GetBytes(s)

            For i As Integer = 0 To bArray.GetUpperBound(0)
                If bArray(i) < 32 Then
                    bArray(i) = 32
                End If
            Next
            Return HttpUtility.HtmlEncode(asciiEncoding.GetString(bArray))
        End If
        Return s
    End Function

    ''' <summary>
    ''' Resolves a path in which any segment may be a wildcard. For "C:\Prog*\Tools" the first call
    ''' takes root "C:\" and pattern "Prog*", then recurses into each match with "Tools". Matches of
    ''' the last segment are returned, and a path with no segment after the root throws to the
    ''' caller.
    ''' </summary>
    Private Function FindFolders(ByVal sRoot As String, ByVal sPath As String) As String()
        Dim oArr() As String = sPath.Split("\"c)
        Dim oList As ArrayList = New ArrayList(oArr)
        Dim sSearch As String, oFolder As String
        If sRoot = "" Then
            sRoot = oList(0) & "\"
            oList.RemoveAt(0)
        End If
        sSearch = oList(0)
        oList.RemoveAt(0)
        Dim oPaths As New ArrayList
        For Each oFolder In IO.Directory.GetDirectories(sRoot, sSearch)
            If oList.Count = 0 Then
                oPaths.Add(oFolder)
            Else
                oPaths.AddRange(FindFolders(oFolder, Join(oList.ToArray, "\")))
            End If
        Next
        Return DirectCast(oPaths.ToArray(GetType(String)), String())
    End Function


    ''' <summary>
    ''' When gSkipSystem is set, the major version is reported as 999. The gfx block is omitted if
    ''' enumeration failed, and it is empty if no adapter had an ID.
    ''' </summary>
    Private Function GetSystemSpecs() As String
        Dim OS As OperatingSystem = Environment.OSVersion
        Dim sVals As New StringBuilder

        sVals.AppendLine("<system>")
        If gSkipSystem Then
            sVals.AppendLine("<major>999</major>")
        Else
            sVals.AppendLine("<major>" & OS.Version.Major & "</major>")
        End If

        sVals.AppendLine("<minor>" & OS.Version.Minor & "</minor>")
        sVals.AppendLine("<rev>" & OS.Version.Revision & "</rev>")
        sVals.AppendLine("<sp>" & HttpUtility.HtmlEncode(OS.ServicePack) & "</sp>")
        sVals.AppendLine("<bit>" & IIf(Environment.GetEnvironmentVariable("ProgramFiles(x86)") = "", "32", "64") & "</bit>")
        Dim oVals() As String = GetGraphicsCards()
        If Not oVals Is Nothing Then
            sVals.AppendLine("<gfx>")
            For Each s As String In oVals
                sVals.Append("<card>")
                sVals.Append(HttpUtility.HtmlEncode(s))

                sVals.AppendLine("</card>")

            Next
            sVals.AppendLine("</gfx>")
        End If
        sVals.AppendLine("</system>")
        Return sVals.ToString
    End Function

    ''' <summary>
    ''' The native call expects cb to hold the record's marshalled size. The strings are pre-filled
    ''' with nulls to their buffer lengths.
    ''' </summary>
    Public Function EmptyDisp() As DisplayDevice
        Dim dd As New DisplayDevice
        dd.cb = Marshal.SizeOf(dd)
        dd.DeviceName = New String(Chr(0), 32)
        dd.DeviceString = New String(Chr(0), 128)
        dd.DeviceID = New String(Chr(0), 128)
        dd.DeviceKey = New String(Chr(0), 128)
        Return dd
    End Function

    ''' <summary>
    ''' Enumerates indices from 0 until the API returns 0, reusing one record for every call.
    ''' Devices with an empty DeviceID are skipped. Any exception returns Nothing rather than a
    ''' partial list.
    ''' </summary>
    Private Function GetGraphicsCards() As String()
        Try
            Dim oGFX As New ArrayList
            Dim iDevNum As Integer = 0
            Dim dRet As Integer = 1

            Dim dispdev As DisplayDevice = EmptyDisp()
            While 0 <> dRet
                dRet = EnumDisplayDevices(Nothing, iDevNum, dispdev, 0)
                If 0 <> dRet Then
                    If dispdev.DeviceID <> "" Then
                        oGFX.Add(dispdev.DeviceString.Trim)
                    End If
                    iDevNum += 1
                End If
            End While
            Return DirectCast(oGFX.ToArray(GetType(String)), String())
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' Reports the same fixed Message text however it is constructed.
''' </summary>
Public Class StopwatchException
    Inherits ApplicationException
    Public Overrides ReadOnly Property Message() As String
        Get
            Return "Stopwatch: QueryPerformanceCounter[Kernel32] returned 0"
        End Get
    End Property
End Class
