' Maps the user's radio-button choice to an EnumReturnValues member that callers read through
' ReturnValue after the form is used. The value starts as Cancel and changes only in btnOK_Click,
' so any other way of leaving keeps Cancel.
Partial Public Class frmFolderOptions

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "Custom"
    Enum EnumReturnValues
        FolderOnly
        IntelligentSubFolders
        AllSubFolders
        Cancel
    End Enum

    Private mReturnValue As EnumReturnValues = EnumReturnValues.Cancel

    ''' <summary>
    ''' Typed Object, so callers get a boxed EnumReturnValues and must cast it before comparing.
    ''' </summary>
    Public ReadOnly Property ReturnValue() As Object
        Get
            Return mReturnValue
        End Get
    End Property

    ''' <summary>
    ''' Radios are tested in order and the first checked one wins; if none is checked, the previous
    ''' value stays.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If Radio1.Checked Then
            mReturnValue = EnumReturnValues.FolderOnly
        ElseIf Radio2.Checked Then
            mReturnValue = EnumReturnValues.IntelligentSubFolders
        ElseIf Radio3.Checked Then
            mReturnValue = EnumReturnValues.AllSubFolders
        End If
    End Sub
#End Region

End Class
