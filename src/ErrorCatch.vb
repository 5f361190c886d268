' Turns a numbered error and its text into a Chinese message for the user. The default property
' hands both to ErrorProcess. For two known numbers, ErrorProcess cuts a table or column name out
' of the text and renders it through FormatTableName and GetCHFieldName. For a third it returns a
' fixed message, and for any other number it returns the text unchanged.
Imports System.Text

Public Class ErrorCatch

    ''' <summary>
    ''' Being the default property, it can be read as oErrMsg(number, text); it only returns a
    ''' string and shows nothing.
    ''' </summary>
    Default ReadOnly Property ShowErrorMsgBox(ByVal ErrNumber As Integer, ByVal ErrMessage As String) As String
        Get
            Return ErrorProcess(ErrNumber, ErrMessage)
        End Get
    End Property

    Private Function ErrorProcess(ByVal ErrNumber As Integer, ByVal ErrMessage As String) As String
        Dim strErrorMessage As StringBuilder = New StringBuilder
        Dim strTableName As String
        Dim strFieldName As String
        Dim iStart As Integer
        Dim iEnd As Integer

        Select Case ErrNumber
            Case 547    '一筆資料還存在其他Table中
                ' The offset 5 skips the three-character marker and two more characters, so text
                ' such as 資料表 'Customer' yields Customer, which becomes 客戶資料檔. If the marker is
                ' missing, IndexOf gives -1 and the scan starts at 4. If no quote follows, the
                ' length is negative and Substring throws.
                iStart = ErrMessage.IndexOf("資料表") + 5
                iEnd = ErrMessage.IndexOf("'", iStart)
                strTableName = FormatTableName(ErrMessage.Substring(iStart, (iEnd - iStart)))
                ' The column name is cut the same way: 8 skips "column" and two characters, so
                ' column 'ProductID' gives ProductID, shown as 品名編號.
                iStart = ErrMessage.IndexOf("column") + 8
                iEnd = ErrMessage.IndexOf("'", iStart)
                strFieldName = GetCHFieldName(ErrMessage.Substring(iStart, (iEnd - iStart)))

                strErrorMessage.Append("刪除失敗！因為【" & strTableName & "】裡有")
                strErrorMessage.Append("這個" & strFieldName & "的資料！")
            Case 515    '輸入的資料不合法
                iStart = ErrMessage.IndexOf("資料行") + 5
                iEnd = ErrMessage.IndexOf("'", iStart)
                strFieldName = GetCHFieldName(ErrMessage.Substring(iStart, (iEnd - iStart)))

                strErrorMessage.Append("存取失敗！因為【" & strFieldName & "】輸入錯誤！")

            Case 2627
                strErrorMessage.Append("品名編號重覆！請重新輸入!")

            Case Else
                strErrorMessage.Append(ErrMessage)

        End Select

        Return strErrorMessage.ToString
    End Function

    Private Function FormatTableName(ByVal strTableName As String) As String
        Dim strChineseTable As String = strTableName
        ' Matching ignores case, a master table and its detail table share one name, and an
        ' unknown table comes back as passed.
        Select Case strTableName.ToLower
            Case "deliverydetail", "deliverymaster"
                strChineseTable = "銷貨單檔"
            Case "purchasedetail", "purchasemaster"
                strChineseTable = "進貨單檔"
            Case "accountpayabledetail", "accountpayablemaster"
                strChineseTable = "付款沖檔主檔"
            Case "accountreceivabledetail", "accountreceivablemaster"
                strChineseTable = "收款沖檔主檔"
            Case "customer"
                strChineseTable = "客戶資料檔"
            Case "supplier"
                strChineseTable = "廠商資料檔"
            Case "product"
                strChineseTable = "品名資料檔"

        End Select
        Return strChineseTable
    End Function

    Public Function GetCHFieldName(ByVal strFieldName As String) As String
        ' Unlike table names, field names must match exactly, including case; unknown names are
        ' returned unchanged.
        Select Case strFieldName
            Case "ProductID"
                Return "品名編號"
            Case "Quantity"
                Return "數量"
            Case "Price"
                Return "單價"
            Case "SafeStock"
                Return "安全庫存量"

            Case "ProductName"
                Return "品名規格"

            Case "CustomerID"
                Return "客戶編號"
            Case "CustomerAttribName"
                Return "客戶簡稱"
            Case "CustomerName"
                Return "客戶名稱"

            Case "PayDays"
                Return "付款日數"
            Case "CreditLine"
                Return "信用額度"
            Case "LastDeliveryDate"
                Return "最近銷貨日"

            Case "SalesManID"
                Return "業務員編號"
            Case "ChineseName"
                Return "業務員姓名"
            Case "EnglishName"
                Return "英文名字"

            Case "ContactPhone"
                Return "聯絡電話"
            Case "MobilePhone"
                Return "行動電話"
            Case "ContactAddress"
                Return "聯絡地址"
            Case "Email"
                Return "電子郵件"

            Case "SupplierID"
                Return "廠商編號"

            Case Else
                Return strFieldName
        End Select

    End Function

    Private Function GetCHAction(ByVal strAction As String) As String
        ' Any other action falls out of the Select, so the function returns Nothing.
        Select Case strAction
            Case "INSERT"
                Return "新增"
            Case "DELETE"
                Return "刪除"
            Case "UPDATE"
                Return "更新"
        End Select

    End Function

End Class
