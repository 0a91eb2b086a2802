' The payments of the selected document: choosing another one shows it on the page.
Namespace UC
    Public Class UCAcpPayNoPrv
        Inherits MyCoreTools.MyBaseUserControl

        Protected WithEvents DDLAcpPayNoPrv As DropDownList

        Private _bolSet As Boolean = False
        Private _intAcpPayNoPrv As Integer

        ''' <summary>The chosen payment, or the one the page has set (a new one before it is listed); 0 for none.</summary>
        Public Property acpPayNoPrv As Integer
            Get
                If _bolSet Then Return _intAcpPayNoPrv
                Return Val(DDLAcpPayNoPrv.SelectedValue)
            End Get
            Set(ByVal value As Integer)
                _intAcpPayNoPrv = value
                _bolSet = True
            End Set
        End Property

        Public ReadOnly Property acpPayNo As Integer
            Get
                Return DB.ActMixPay.DAT.ActMixPayFun.GetAcpPayNoByAcpPayNoPrv(AcmYear, AcmNo, AcmYear, acpPayNoPrv)
            End Get
        End Property

        ''' <summary>Lists the document's payments again: the one the page has set stays chosen, else the first.</summary>
        Public Sub SetUCData()
            ToolsFun.WebDDListFun.SetItems(DDLAcpPayNoPrv, MyDBTools.DBSQLTool.GetDT("SELECT acpPayNoPrv, CAST(acpPayNoPrv AS varchar(5)) + ' ' + COALESCE(acpPayName, '')" &
                " FROM actPay WHERE acmYear = @acmYear AND acmNo = @acmNo AND acmNo1 = @acmNo1 AND acpPayYear = @acmYear ORDER BY acpPayNoPrv", Nothing,
                "@acmYear", AcmYear, "@acmNo", AcmNo, "@acmNo1", AcmNo1))
            If _bolSet Then DDLAcpPayNoPrv.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLAcpPayNoPrv.Items, _intAcpPayNoPrv)
            _bolSet = False
            DDLAcpPayNoPrv.Enabled = True
        End Sub

        Public Sub AddData()
            DDLAcpPayNoPrv.Enabled = False
        End Sub

        Public Sub EditData()
            DDLAcpPayNoPrv.Enabled = False
        End Sub
    End Class
End Namespace
