' The selected document's word number (with its sub-number).
Namespace UC
    Public Class UCActWordNum
        Inherits MyCoreTools.MyBaseUserControl

        Protected WithEvents LBAcmWordNum As Label

        Public ReadOnly Property AcmWordNum As String
            Get
                ' The number is queried again on each read; an unknown document or a NULL word
                ' number yields an empty string.
                Return MyDBTools.DBSQLTool.GetValue("SELECT acmWordNum FROM actMain WHERE acmYear = @acmYear AND acmNo = @acmNo", Nothing,
                                                    "@acmYear", AcmYear, "@acmNo", AcmNo) & ""
            End Get
        End Property

        Private Sub UCActWordNum_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            ' A sub-number above 0 is appended after a dash, e.g. AcmNo1 = 2 adds "-2"; 0 shows
            ' the word number alone.
            LBAcmWordNum.Text = AcmWordNum & If(AcmNo1 > 0, "-" & AcmNo1, "")
        End Sub
    End Class
End Namespace
