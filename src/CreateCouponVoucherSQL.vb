Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil
''' <summary>
''' Each shared function builds one SQL statement by joining its arguments into the text and runs it
''' through dbUtil on the caller's connection and transaction. The class holds no state, so anything
''' that must happen together, such as taking an ID and recording the voucher, depends on the caller
''' passing the same objTrans.
''' </summary>
Friend Class CreateCouponVoucherSQL
    ''' <summary>
    ''' Returns voucher detail rows whose type is in the given group, that have not expired, and
    ''' whose ReuseCoupon is 2.
    ''' </summary>
    Public Shared Function GetCreateNextVoucherCouponDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfVoucherTypeID As String, ByVal currentDate As String) As DataTable
        Dim sqlString As String = ""
        ' Both string arguments go into the SQL unchanged. groupOfVoucherTypeID must already be a
        ' comma-separated ID list such as "3,7", and currentDate a ready SQL date literal. A row
        ' with a NULL ExpireDate counts as never expiring.
        sqlString = "Select * From VoucherDetail Where VoucherTypeID IN (" + groupOfVoucherTypeID + ") AND ((ExpireDate Is NULL) OR  (ExpireDate >= " + currentDate + ")) AND ReuseCoupon = 2 "
        Return dbUtil.List(sqlString, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Hands out per-shop, per-voucher-type sequence numbers. The stored NextVoucherCouponID holds
    ''' the value most recently returned. For example, stored 41 gives a return of 42 and stores 42.
    ''' With no row yet, it inserts 1 and returns 1.
    ''' </summary>
    Public Shared Function GetNextCouponVoucherID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal voucherTypeID As Integer, ByVal shopID As Integer) As Integer
        Dim dt As DataTable
        ' FOR UPDATE locks the counter row until objTrans ends. Another transaction reading the
        ' same pair then waits instead of getting the same number.
        Dim sqlString As String = "Select * From VoucherCouponAutoCreateID Where VoucherTypeID = " + CStr(voucherTypeID) + " AND ShopID = " + CStr(shopID) + " FOR UPDATE"
        dt = dbUtil.List(sqlString, objCnn, objTrans)
        Dim nextID As Integer
        If dt.Rows.Count = 0 Then
            nextID = 1
            sqlString = "Insert INTO VoucherCouponAutoCreateID(VoucherTypeID, ShopID, NextVoucherCouponID) VALUES(" + CStr(voucherTypeID) + ", " + CStr(shopID) + ", " + CStr(nextID) + ")"
            dbUtil.sqlExecute(sqlString, objCnn, objTrans)
        Else
            nextID = dt.Rows(0).Item("NextVoucherCouponID") + 1
            sqlString = "Update VoucherCouponAutoCreateID Set NextVoucherCouponID = " + CStr(nextID) + " Where VoucherTypeID = " + CStr(voucherTypeID) + " AND ShopID = " + CStr(shopID)
            dbUtil.sqlExecute(sqlString, objCnn, objTrans)
        End If
        Return nextID
    End Function
    ''' <summary>
    ''' Writes nextID over the counter directly and returns the sqlExecute result. If
    ''' GetNextCouponVoucherID has never created the row for this pair, the UPDATE matches nothing.
    ''' </summary>
    Public Shared Function UpdateNextCouponVoucherID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal voucherTypeID As Integer, ByVal shopID As Integer, ByVal nextID As Integer) As Integer
        Dim sqlString As String = "Update VoucherCouponAutoCreateID Set NextVoucherCouponID = " + CStr(nextID) + " Where VoucherTypeID = " + CStr(voucherTypeID) + " AND ShopID = " + CStr(shopID)
        Return dbUtil.sqlExecute(sqlString, objCnn, objTrans)
    End Function
    Public Shared Function GetNotGenerateFromOrderCouponVoucher(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transID As Integer, ByVal transComID As Integer) As DataTable
        ' Selects the rows of one transaction that still have no voucher number, meaning an empty
        ' CreateVoucherNo and TypeID 0. Ordering by VoucherTypeID returns rows of the same type
        ' together.
        Dim sqlString As String = "Select * From OrderCreateCouponVoucherFront Where TransactionID = " + CStr(transID) + " AND ComputerID = " + CStr(transComID) + " AND  CreateVoucherNo = '' AND TypeID = 0 Order By VoucherTypeID "
        Return dbUtil.List(sqlString, objCnn, objTrans)
    End Function
    Public Shared Function UpdateCreateCouponVoucherNoInOrderCouponVoucher(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transID As Integer, ByVal transComID As Integer, ByVal createID As Integer, ByVal couponVoucherNo As String, ByVal typeID As Integer, ByVal expireDate As String) As Integer
        ' couponVoucherNo is escaped and quoted, but expireDate is inserted raw, so it must
        ' already be a SQL literal such as a quoted date or NULL. Once a non-empty number is
        ' written, the row no longer matches GetNotGenerateFromOrderCouponVoucher.
        Dim sqlString As String = "Update OrderCreateCouponVoucherFront Set CreateVoucherNo = '" + pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(couponVoucherNo) + "', TypeID = " + CStr(typeID) + ", ExpireDate = " + expireDate + " Where TransactionID = " + CStr(transID) + " AND ComputerID = " + CStr(transComID) + " AND  CreateID = " & CStr(createID)
        Return dbUtil.sqlExecute(sqlString, objCnn, objTrans)
    End Function
    Public Shared Function InsertHistoryCreateCouponVoucherFromOrderCreateCouponVoucher(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal transID As Integer, ByVal transComID As Integer, ByVal createDateTime As String, ByVal createFromID As Integer) As DataTable
        ' Copies every row of the transaction that has a voucher number into history with one
        ' INSERT ... SELECT. shopID is stored as ProductLevelID, and createDateTime is spliced in
        ' raw. The return value is whatever dbUtil.List gives for this statement.
        Dim sqlString As String = "Insert INTO HistoryOfCreateCouponVoucher(ProductLevelID, TransactionID, ComputerID, CreateID, VoucherTypeID,  CreateVoucherNo, TypeID, CreateDateTime, ExpireDate, CreateFromID, CreateFromPromotionID) Select " + CStr(shopID) + ", TransactionID, ComputerID, CreateID, VoucherTypeID, CreateVoucherNo, TypeID, " + createDateTime + ", ExpireDate, " & CStr(createFromID) & ", CreateFromPromotionID From OrderCreateCouponVoucherFront Where TransactionID = " + CStr(transID) + " AND ComputerID = " + CStr(transComID) + " AND CreateVoucherNo <> '' "
        Return dbUtil.List(sqlString, objCnn, objTrans)
    End Function
    Public Shared Function InsertHistoryCreateCouponVoucherFromRedeemOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal transID As Integer, ByVal transComID As Integer, ByVal createDateTime As String, ByVal createFromID As Integer) As Integer
        ' The same history insert, sourced from redeem order details. OrderDetailID fills
        ' CreateID, VoucherExpireDate fills ExpireDate, and RedeemID fills CreateFromPromotionID.
        ' Only rows flagged IsCreateVoucherCoupon = 1 with a number are copied.
        Dim sqlString As String = "Insert INTO HistoryOfCreateCouponVoucher(ProductLevelID, TransactionID, ComputerID, CreateID, VoucherTypeID,  CreateVoucherNo, TypeID, CreateDateTime, ExpireDate, CreateFromID, CreateFromPromotionID) Select " + CStr(shopID) + ", TransactionID, ComputerID, OrderDetailID, VoucherTypeID, CreateVoucherNo, TypeID, " + createDateTime + ", VoucherExpireDate, " & CStr(createFromID) & ", RedeemID From RedeemPointOrderDetail Where TransactionID = " + CStr(transID) + " AND ComputerID = " + CStr(transComID) + " AND IsCreateVoucherCoupon = 1 AND CreateVoucherNo <> '' "
        Return dbUtil.sqlExecute(sqlString, objCnn, objTrans)
    End Function
    Public Shared Function InsertHistoryCreateCouponVoucherFromWeb(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal voucherTypeID As Integer, ByVal couponVoucherNo As String, ByVal typeID As Integer, ByVal expDate As String, ByVal createDateTime As String, ByVal createFromID As Integer) As Integer
        ' A voucher created this way has no order, so TransactionID, ComputerID, CreateID and
        ' CreateFromPromotionID are written as 0. expDate and createDateTime must already be SQL
        ' literals.
        Dim sqlString As String = "Insert INTO HistoryOfCreateCouponVoucher(ProductLevelID, TransactionID, ComputerID, CreateID, VoucherTypeID,  CreateVoucherNo, TypeID, CreateDateTime, ExpireDate, CreateFromID, CreateFromPromotionID) VALUES (" + CStr(shopID) + ", 0,0,0, " + CStr(voucherTypeID) + ", '" + pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(couponVoucherNo) + "', " + CStr(typeID) + ", " + createDateTime + ", " + expDate + ", " & CStr(createFromID) & ", 0) "
        Return dbUtil.sqlExecute(sqlString, objCnn, objTrans)
    End Function
End Class
