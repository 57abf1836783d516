' Lets the user pick an HTML file, reads it with the system default encoding, and hands the text
' to ExtractPlainText. The returned plain text, charset and codepage are then shown on the form. A
' second button changes the font of the result box.
Imports System.IO
Imports System.Text
Imports cyraTec.HtmlConvert

Partial Public Class frmMain

    Public Shared Sub Main()
        Application.Run(New frmMain())
    End Sub

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' On click: open a HTML file and convert its content to a plain text
    ''' </summary>
    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpen.Click
        Dim strContent As String
        Dim strData As String
        Dim strCharset As String
        Dim intCodepage As Integer
        Dim blnResult As Boolean

        OpenDialog.Filter = "HTML files|*.htm;*.html;*.shtm;*.shtml"
        If OpenDialog.ShowDialog = DialogResult.OK Then
            ' The file is decoded with Encoding.Default before any charset is known, so
            ' ExtractPlainText receives already-decoded text.
            With New StreamReader(OpenDialog.FileName, Encoding.Default)
                strContent = .ReadToEnd
                .Close()
            End With

            blnResult = ExtractPlainText(strContent, strData, True, strCharset, intCodepage)
            ' A False result only sets the warning label; the extracted text, codepage and charset
            ' are still displayed below.
            If blnResult = True Then
                lblCodepageState.Text = ""
            Else
                lblCodepageState.Text = "The required codepage is not available!"
            End If

            txtData.Text = strData
            lblCodepage.Text = CType(intCodepage, String)
            lblCharset.Text = strCharset
        End If
    End Sub

    Private Sub cmdFont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFont.Click
        Dim resFont As DialogResult

        ' Preloading the current font lets the dialog start from it, and Cancel leaves the font
        ' unchanged.
        FontDialog.Font = txtData.Font
        resFont = FontDialog.ShowDialog

        If resFont = DialogResult.OK Then
            txtData.Font = FontDialog.Font
        End If
    End Sub
End Class
