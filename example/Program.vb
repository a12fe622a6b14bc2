Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSCreateCouponVoucherNo

''' <summary>
''' Makes a batch of numbers for a voucher type and prints what each reads back as.
''' Arguments: shop ID, voucher type ID, count.
''' </summary>
Module Program
    ''' <summary>
    ''' Expects three arguments in order: shop ID, voucher type ID and count; a missing or
    ''' non-numeric argument makes CInt or the array index throw before any database work.
    ''' </summary>
    Sub Main(ByVal args As String())
        ' The connection string comes from POS_DB_CONNECTION when it is set, otherwise a local
        ' default.
        Using cnn As New MySqlConnection(If(Environment.GetEnvironmentVariable("POS_DB_CONNECTION"), "Server=localhost;Database=pos;User ID=pos;Password=pos"))
            cnn.Open()
            Dim numbers() As String = Nothing
            Dim expireDates() As DateTime = Nothing
            Dim resultText As String = Nothing
            ' Date.Today is the day the expiry is counted from, and no transaction is passed in;
            ' on False only resultText is printed.
            If Not POSAutoCreateCouponVoucher.GenerateListOfVoucherCouponNumber(New CDBUtil, cnn, CInt(args(0)), CInt(args(1)), Date.Today, CInt(args(2)), expireDates, numbers, resultText) Then
                Console.WriteLine(resultText)
                Return
            End If
            For Each number As String In numbers
                Dim info As POSAutoCreateCouponVoucher.NextCouponVoucher_Data = Nothing
                POSAutoCreateCouponVoucher.RetrieveNextCouponVoucherInformation(number, info)
                ' ExpireDate equal to DateTime.MinValue is how a voucher type with no expiry reads
                ' back.
                Console.WriteLine(number & "  header " & info.CouponVoucherHeader & "  shop " & info.CreateAtShopID & "  code " & info.CouponVoucherCode &
                                  "  expires " & If(info.ExpireDate = DateTime.MinValue, "never", info.ExpireDate.ToString("yyyy-MM-dd")))
            Next
        End Using
    End Sub
End Module
