Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports Xunit

''' <summary>
''' Tests of POSAutoCreateCouponVoucher, against the database that tests/setup-db.sh makes.
''' </summary>
Public Class POSAutoCreateCouponVoucherTests
    Implements IDisposable

    ''' <summary>
    ''' This is the same environment variable and fallback as the example program, so tests and
    ''' example hit one database.
    ''' </summary>
    Private Shared ReadOnly connectionString As String = If(Environment.GetEnvironmentVariable("POS_DB_CONNECTION"), "Server=localhost;Database=pos;User ID=pos;Password=pos")
    Private ReadOnly cnn As New MySqlConnection(connectionString)
    Private ReadOnly dbUtil As New CDBUtil
    ''' <summary>
    ''' A fixed day keeps expiry dates predictable; for example, 30 days after 2025-03-01 gives
    ''' 2025-03-31.
    ''' </summary>
    Private ReadOnly today As New DateTime(2025, 3, 1)
    ''' <summary>
    ''' This is already a quoted SQL literal, passed straight into generated statements.
    ''' </summary>
    Private Const CREATE_DATETIME As String = "'2025-03-01 10:00:00'"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from emptied tables and the
    ''' same four voucher types.
    ''' </summary>
    Public Sub New()
        cnn.Open()
        ' Clears every table the tests read, so number counters restart and history counts hold
        ' only this test's rows.
        For Each table In {"VoucherDetail", "VoucherCouponAutoCreateID", "OrderCreateCouponVoucherFront", "HistoryOfCreateCouponVoucher", "RedeemPointOrderDetail"}
            Exec("DELETE FROM " & table)
        Next
        ' Type 1: a day count, which wins over its date; 2: no expiry; 3: a fixed date, and a header with a quote
        ' and an "N"; 4: expired, so not current.
        Exec("INSERT INTO VoucherDetail(VoucherTypeID, VoucherHeader, TypeID, ValidDayAfterCreate, ExpireDate, ReuseCoupon) VALUES " &
             "(1, 'GV', 11, 30, '2025-12-31', 2), (2, 'cp', 12, 0, NULL, 2), (3, 'V''N', 13, 0, '2025-06-30', 2), (4, 'OLD', 14, 0, '2025-02-28', 2)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cnn.Dispose()
    End Sub

    Private Sub Exec(ByVal sql As String)
        dbUtil.sqlExecute(sql, cnn, Nothing)
    End Sub

    Private Function Query(ByVal sql As String) As DataRowCollection
        Return dbUtil.List(sql, cnn, Nothing).Rows
    End Function

    ''' <summary>
    ''' Fails the test, showing the number, when the reader refuses it.
    ''' </summary>
    Private Function Read(ByVal number As String) As POSAutoCreateCouponVoucher.NextCouponVoucher_Data
        Dim info As POSAutoCreateCouponVoucher.NextCouponVoucher_Data = Nothing
        Assert.True(POSAutoCreateCouponVoucher.RetrieveNextCouponVoucherInformation(number, info), number)
        Return info
    End Function

    ''' <summary>
    ''' Runs the generator inside its own transaction and commits even on failure. It returns
    ''' Nothing when generation fails. An extra connection lets it act as a second terminal.
    ''' </summary>
    Private Function FromVoucherDetail(ByVal shopID As Integer, ByVal voucherTypeID As Integer, ByRef expireDate As DateTime, ByRef resultText As String, Optional ByVal connection As MySqlConnection = Nothing) As String
        Dim number As String = Nothing
        connection = If(connection, cnn)
        Dim trans As MySqlTransaction = connection.BeginTransaction()
        Dim ok As Boolean = POSAutoCreateCouponVoucher.GenerateVoucherCouponNumberFromVoucherDetail(dbUtil, connection, trans, shopID, voucherTypeID, today, expireDate, number, resultText)
        trans.Commit()
        Return If(ok, number, Nothing)
    End Function

    <Fact>
    Public Sub OrderPendingRowsGetNumbersThenHistory()
        Exec("INSERT INTO OrderCreateCouponVoucherFront(TransactionID, ComputerID, CreateID, VoucherTypeID) VALUES (7, 1, 1, 1), (7, 1, 2, 2), (7, 1, 3, 1), (7, 1, 4, 4)")
        Dim resultText As String = Nothing
        Dim trans As MySqlTransaction = cnn.BeginTransaction()
        ' Shop 5, transaction 7, computer 1; the pending rows are filled inside the caller's
        ' transaction.
        Assert.True(POSAutoCreateCouponVoucher.GenerateVoucherCouponNumberFromOrderCouponVoucherFront(dbUtil, cnn, trans, 5, 7, 1, today, CREATE_DATETIME, resultText), resultText)
        trans.Commit()

        Dim rows As DataRowCollection = Query("SELECT CreateVoucherNo, TypeID, ExpireDate FROM OrderCreateCouponVoucherFront ORDER BY CreateID")
        ' Numbering runs separately per voucher type, so type 1 and type 2 both start at 5000001,
        ' and the header comes back upper-cased.
        Assert.Equal({"GV", "5000001"}, {Read(rows(0)(0)).CouponVoucherHeader, Read(rows(0)(0)).CouponVoucherCode})
        Assert.Equal({"CP", "5000001"}, {Read(rows(1)(0)).CouponVoucherHeader, Read(rows(1)(0)).CouponVoucherCode})
        Assert.Equal("5000002", Read(rows(2)(0)).CouponVoucherCode)
        ' TypeID is copied from VoucherDetail; the expired type 4 row is left at 0.
        Assert.Equal({11, 12, 11, 0}, {rows(0)(1), rows(1)(1), rows(2)(1), rows(3)(1)})
        ' Type 1's 30-day count wins over its 2025-12-31 date; type 2 has no expiry and stays
        ' NULL.
        Assert.Equal(New DateTime(2025, 3, 31), rows(0)(2))
        Assert.Equal(DBNull.Value, rows(1)(2))
        ' The expired type gets no number, only an empty string.
        Assert.Equal("", CStr(rows(3)(0)))
        ' One history row per numbered order row, three of four, marked with CreateFromID 1.
        Assert.Equal(3L, Query("SELECT COUNT(*) FROM HistoryOfCreateCouponVoucher WHERE CreateFromID = 1 AND TransactionID = 7 AND ProductLevelID = 5")(0)(0))

        ' With no pending rows for transaction 8 and no transaction at all, the call still
        ' succeeds and leaves resultText empty.
        Assert.True(POSAutoCreateCouponVoucher.GenerateVoucherCouponNumberFromOrderCouponVoucherFront(dbUtil, cnn, Nothing, 5, 8, 1, today, CREATE_DATETIME, resultText))
        Assert.Equal("", resultText)
    End Sub

    <Fact>
    Public Sub VoucherDetailNumbersRunPerTypeAndShop()
        Dim expireDate As DateTime
        Dim resultText As String = Nothing
        ' Codes are the shop ID followed by a six-digit counter per shop and type, so a second
        ' call gives 5000002.
        Assert.Equal("5000001", Read(FromVoucherDetail(5, 1, expireDate, resultText)).CouponVoucherCode)
        Assert.Equal("5000002", Read(FromVoucherDetail(5, 1, expireDate, resultText)).CouponVoucherCode)
        Assert.Equal(New DateTime(2025, 3, 31), expireDate)
        ' A different shop starts its own counter for the same type, and so does a different type
        ' in the same shop.
        Assert.Equal("6000001", Read(FromVoucherDetail(6, 1, expireDate, resultText)).CouponVoucherCode)
        Assert.Equal("5000001", Read(FromVoucherDetail(5, 3, expireDate, resultText)).CouponVoucherCode)

        ' Type 4 expired before today, so no number is made, yet resultText stays empty rather
        ' than holding an error.
        Assert.Null(FromVoucherDetail(5, 4, expireDate, resultText))
        Assert.Equal("", resultText)

        ' A second terminal asking while the first one's transaction is open waits for it, and gets the next number.
        Dim first As MySqlTransaction = cnn.BeginTransaction()
        Dim number As String = Nothing
        POSAutoCreateCouponVoucher.GenerateVoucherCouponNumberFromVoucherDetail(dbUtil, cnn, first, 5, 1, today, expireDate, number, resultText)
        Using other As New MySqlConnection(connectionString)
            other.Open()
            ' The second request runs on its own connection and thread so it can block on the
            ' first transaction's lock.
            Dim second As Task(Of String) = Task.Run(Function() FromVoucherDetail(5, 1, Nothing, Nothing, other))
            ' This gives the second request time to reach the lock before the first transaction
            ' commits.
            Threading.Thread.Sleep(1000)
            first.Commit()
            Assert.Equal({"5000003", "5000004"}, {Read(number).CouponVoucherCode, Read(second.Result).CouponVoucherCode})
        End Using
    End Sub

    <Fact>
    Public Sub RedeemOrderNumbersGoIntoHistory()
        Exec("INSERT INTO RedeemPointOrderDetail(TransactionID, ComputerID, OrderDetailID, RedeemID, VoucherTypeID, IsCreateVoucherCoupon, CreateVoucherNo, TypeID, VoucherExpireDate) VALUES " &
             "(9, 2, 1, 40, 1, 1, 'A1', 11, '2025-04-01'), (9, 2, 2, 41, 2, 1, 'A2', 12, NULL), (9, 2, 3, 42, 0, 0, '', 0, NULL), (10, 2, 1, 43, 1, 1, 'A3', 11, NULL)")
        ' Only transaction 9 on computer 2 counts, and the row with IsCreateVoucherCoupon 0 is
        ' skipped, leaving two rows for each source.
        Assert.Equal(2, POSAutoCreateCouponVoucher.InsertHistoryOfCreateCouponVoucherFromRedeemOrderDetail(dbUtil, cnn, Nothing, 5, 9, 2, CREATE_DATETIME))
        Assert.Equal(2, POSAutoCreateCouponVoucher.InsertHistoryOfCreateCouponVoucherFromRedeemOrderDetailFromWebSale(dbUtil, cnn, Nothing, 5, 9, 2, CREATE_DATETIME))

        Dim rows As DataRowCollection = Query("SELECT CreateFromID, CreateID, CreateVoucherNo, CreateFromPromotionID, ExpireDate FROM HistoryOfCreateCouponVoucher ORDER BY CreateFromID, CreateID")
        Assert.Equal(4, rows.Count)
        ' From redeem orders: CreateFromID 2, OrderDetailID as CreateID, and RedeemID as
        ' CreateFromPromotionID.
        Assert.Equal({2, 1, "A1", 40, New DateTime(2025, 4, 1)}, rows(0).ItemArray)
        ' The web-sale copy of the same rows is told apart by CreateFromID 3.
        Assert.Equal({3, 2}, {rows(3)(0), rows(3)(1)})
    End Sub

    <Fact>
    Public Sub BatchOfNumbersWithHistory()
        Dim numbers() As String = Nothing
        Dim expireDates() As DateTime = Nothing
        Dim resultText As String = Nothing
        ' This asks for three numbers of type 3 in shop 5, all committed by the call itself.
        Assert.True(POSAutoCreateCouponVoucher.GenerateListOfVoucherCouponNumber(dbUtil, cnn, 5, 3, today, 3, expireDates, numbers, resultText), resultText)
        Assert.Equal(3, numbers.Distinct().Count())
        ' Type 3 has no day count, so its fixed date applies to each number.
        Assert.Equal(New DateTime(2025, 6, 30), expireDates(2))

        Dim stored As DataRowCollection = Query("SELECT CreateVoucherNo, CreateDateTime, CreateFromID FROM HistoryOfCreateCouponVoucher ORDER BY CreateVoucherNo")
        Assert.Equal(numbers.OrderBy(Function(n) n, StringComparer.Ordinal), stored.Cast(Of DataRow).Select(Function(r) CStr(r(0))).OrderBy(Function(n) n, StringComparer.Ordinal))
        ' Every number in the batch shares one creation time.
        Assert.Single(stored.Cast(Of DataRow).Select(Function(r) r(1)).Distinct())
        Assert.All(stored.Cast(Of DataRow), Sub(r) Assert.Equal(3, r(2)))

        ' An unknown voucher type fails with this exact message.
        Assert.False(POSAutoCreateCouponVoucher.GenerateListOfVoucherCouponNumber(dbUtil, cnn, 5, 99, today, 3, expireDates, numbers, resultText))
        Assert.Equal("Voucher Detail Not Found.", resultText)
    End Sub

    <Fact>
    Public Sub NumberReadsBackOrIsRefused()
        Dim expireDate As DateTime
        Dim number As String = FromVoucherDetail(12, 3, expireDate, Nothing)
        ' The reader accepts a lower-cased number, and the header keeps its quote and N.
        Dim info As POSAutoCreateCouponVoucher.NextCouponVoucher_Data = Read(LCase(number))
        Assert.Equal({"V'N", "12000001"}, {info.CouponVoucherHeader, info.CouponVoucherCode})
        Assert.Equal(12, info.CreateAtShopID)
        Assert.Equal(New DateTime(2025, 6, 30), info.ExpireDate)
        Assert.Equal(DateTime.MinValue, Read(FromVoucherDetail(12, 2, expireDate, Nothing)).ExpireDate)

        ' Altering one character after the five-digit security code makes the code stop fitting.
        Dim changed As String = Mid(number, 1, 7) & If(Mid(number, 8, 1) = "A", "B", "A") & Mid(number, 9)
        ' This checks a changed number, a number cut to 15 characters, and a correctly encrypted
        ' text whose content the reader still refuses.
        For Each refused In {changed, Mid(number, 1, 15), pRoMiSeUtil.pRoMiSeUtil.ReturnpRoMiSeEnCryptString("GV12000001123456")}
            Assert.False(POSAutoCreateCouponVoucher.RetrieveNextCouponVoucherInformation(refused, info), refused)
        Next
    End Sub
End Class
