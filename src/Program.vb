''' <summary>
''' The start: "[/skipsystem] REQUEST.xml" scans the request and writes the report to standard
''' output; "/folder FOLDER" asks through Folder Options how FOLDER is scanned and adds it to the
''' custom folders.
''' </summary>
Public Module Program

    Public Sub Main(ByVal args() As String)
        If args.Length = 2 AndAlso args(0) = "/folder" Then
            Dim oForm As New frmFolderOptions
            oForm.ShowDialog()
            Dim sFlag As String
            Select Case CType(oForm.ReturnValue, frmFolderOptions.EnumReturnValues)
                Case frmFolderOptions.EnumReturnValues.FolderOnly
                    sFlag = "|F"
                Case frmFolderOptions.EnumReturnValues.IntelligentSubFolders
                    sFlag = "|I"
                Case frmFolderOptions.EnumReturnValues.AllSubFolders
                    sFlag = "|R"
                Case Else
                    Return
            End Select
            Dim sFolders As String = MyGlobal.GetSetting(ENUM_SETTINGS.CustomFolders, "")
            If sFolders <> "" Then sFolders &= Chr(13)
            MyGlobal.SaveSetting(ENUM_SETTINGS.CustomFolders, sFolders & args(1) & sFlag)
            Return
        End If

        gSkipSystem = (args(0) = "/skipsystem")
        Dim oScanner As New Scanner
        Dim sReport As String = oScanner.DoScan(IO.File.ReadAllText(args(args.Length - 1)), 0)
        If sReport = "" AndAlso oScanner.ErrorScan IsNot Nothing Then
            Console.Error.WriteLine(oScanner.ErrorScan.Message)
        Else
            Console.WriteLine(sReport)
        End If
    End Sub
End Module
