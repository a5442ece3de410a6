' Stands in for the outside assembly CostingClass (material cost calculation and parsing of scanned bar codes).
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace CostingClass

    Namespace pRoMiSeCosting

        Public Class CostClass

            ''' <summary>
            ''' (Re)creates table resultTableName (MaterialID, TotalAmount, TotalPrice) with, for each
            ''' material, the small-unit amount and the net price brought into inventory invID in that
            ''' month: the lines of its approved documents (DocumentStatus 2) dated in the month whose
            ''' type moves stock in (DocumentType.MovementInStock 1). TotalPrice / TotalAmount is the
            ''' material's average cost per small unit for the month. The caller drops the table.
            ''' </summary>
            Public Sub MaterialStdCost(ByVal resultTableName As String, ByVal costMonth As Integer, ByVal costYear As Integer, ByVal invID As Integer, ByVal objCnn As MySqlConnection)
                Dim table As String = "`" & resultTableName.Replace("`", "``") & "`"
                Dim monthStart As New Date(costYear, costMonth, 1)
                ExecuteWithParameters("DROP TABLE IF EXISTS " & table, objCnn, Nothing)
                ExecuteWithParameters("CREATE TABLE " & table & " (MaterialID INT NOT NULL PRIMARY KEY, " & _
                                      "TotalAmount DECIMAL(18,4) NOT NULL DEFAULT 0, TotalPrice DECIMAL(18,4) NOT NULL DEFAULT 0)", objCnn, Nothing)
                ExecuteWithParameters("INSERT INTO " & table & " (MaterialID, TotalAmount, TotalPrice) " & _
                                      "SELECT dd.ProductID, SUM(dd.UnitSmallAmount), SUM(dd.ProductNetPrice) " & _
                                      "FROM Document d, DocDetail dd, DocumentType dt " & _
                                      "WHERE d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND d.ProductLevelID = @inv " & _
                                      "AND d.DocumentStatus = 2 AND d.DocumentDate >= @monthStart AND d.DocumentDate < @nextMonthStart " & _
                                      "AND dt.DocumentTypeID = d.DocumentTypeID AND dt.ShopID = d.ShopID AND dt.LangID = 1 AND dt.ComputerID = 0 " & _
                                      "AND dt.MovementInStock = 1 GROUP BY dd.ProductID", objCnn, Nothing, _
                                      New MySqlParameter("@inv", invID), New MySqlParameter("@monthStart", monthStart), _
                                      New MySqlParameter("@nextMonthStart", monthStart.AddMonths(1)))
            End Sub
        End Class

    End Namespace

    Public Class InventoryImportExcel

        ''' <summary>
        ''' Splits a scanned bar code into material code, amount and price per unit by the rows of
        ''' barCodeReadingSetting (table MaterialBarCodeReadingSetting), tried in SettingID order.
        ''' A row applies when the code starts with BarCodePrefix ("" = any) and has BarCodeLength
        ''' characters (0 = any); it cuts the material code at CodeStart/CodeLength (1-based), and
        ''' the amount and the price at AmountStart/AmountLength and PriceStart/PriceLength (length 0
        ''' = not in the code), as digits with AmountDecimal/PriceDecimal implied decimals. With no
        ''' row that applies the whole trimmed text is the code, with amount and price 0; an empty
        ''' text gives an empty code.
        ''' </summary>
        Public Shared Sub MaterialParsingToCodeAmountAndPrice(ByVal barCodeReadingSetting As DataTable, ByVal inputCode As String, _
                                                              ByRef materialCode As String, ByRef amount As Decimal, ByRef pricePerUnit As Decimal)
            Dim code As String = Trim(inputCode)
            materialCode = code
            amount = 0
            pricePerUnit = 0
            If code = "" OrElse barCodeReadingSetting Is Nothing Then Return

            For Each setting As DataRow In barCodeReadingSetting.Select("", "SettingID")
                Dim prefix As String = If(IsDBNull(setting("BarCodePrefix")), "", CStr(setting("BarCodePrefix")))
                Dim length As Integer = CInt(setting("BarCodeLength"))
                If Not code.StartsWith(prefix, StringComparison.Ordinal) OrElse (length > 0 AndAlso code.Length <> length) Then Continue For

                Dim partCode As String = CutPart(code, CInt(setting("CodeStart")), CInt(setting("CodeLength")))
                Dim partAmount As Decimal, partPrice As Decimal
                If partCode Is Nothing _
                   OrElse Not ReadNumber(code, CInt(setting("AmountStart")), CInt(setting("AmountLength")), CInt(setting("AmountDecimal")), partAmount) _
                   OrElse Not ReadNumber(code, CInt(setting("PriceStart")), CInt(setting("PriceLength")), CInt(setting("PriceDecimal")), partPrice) Then
                    Continue For
                End If
                materialCode = partCode.Trim()
                amount = partAmount
                pricePerUnit = partPrice
                Return
            Next
        End Sub

        ''' <summary>The part of text at the 1-based start with that length; Nothing when it does not fit.</summary>
        Private Shared Function CutPart(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
            If start < 1 OrElse length < 1 OrElse start - 1 + length > text.Length Then Return Nothing
            Return text.Substring(start - 1, length)
        End Function

        ''' <summary>Reads the digits at start/length as a number with decimals implied decimals; length 0 gives 0.</summary>
        Private Shared Function ReadNumber(ByVal text As String, ByVal start As Integer, ByVal length As Integer, ByVal decimals As Integer, ByRef value As Decimal) As Boolean
            value = 0
            If length = 0 Then Return True
            Dim digits As String = CutPart(text, start, length)
            If digits Is Nothing OrElse Not digits.All(AddressOf Char.IsDigit) Then Return False
            value = Decimal.Parse(digits, Globalization.CultureInfo.InvariantCulture) / CDec(Math.Pow(10, decimals))
            Return True
        End Function
    End Class

End Namespace
