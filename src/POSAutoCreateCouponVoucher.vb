' Builds and reads back coupon and voucher numbers for a MySQL-backed POS. Every generator follows
' the same path: load the voucher type's detail row, ask for the next running ID for the type and
' shop, and pass both to CreateVoucherCouponNumber. That function works out the expiry, assembles
' header + "N" + shop ID + six-digit ID + six-digit expiry, and encrypts the result. The
' generators then either write the number back onto order rows or record it in history, inside a
' transaction that the caller or the method supplies. RetrieveNextCouponVoucherInformation
' reverses that layout, so the format and the LEN_ constants must stay in step.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports MySql.Data.MySqlClient

Imports POSMySQL.POSControl

Public Class POSAutoCreateCouponVoucher

    ''' <summary>
    ''' Parsed parts of a coupon or voucher number, as RetrieveNextCouponVoucherInformation returns
    ''' them; ExpireDate is DateTime.MinValue when the number carries no expiry or an unparsable
    ''' one.
    ''' </summary>
    Public Class NextCouponVoucher_Data
        Public NextCouponVoucherNumber As String
        Public CouponVoucherHeader As String
        Public CouponVoucherCode As String
        Public CreateAtShopID As Integer
        Public ExpireDate As Date

        Public Shared Function NewNewCouponVoucher(ByVal nextNumber As String, ByVal header As String, ByVal code As String, ByVal createShopID As Integer, ByVal expireDate As Date) As NextCouponVoucher_Data
            Dim currVoucher As New NextCouponVoucher_Data

            currVoucher.NextCouponVoucherNumber = nextNumber
            currVoucher.CouponVoucherHeader = header
            currVoucher.CouponVoucherCode = code
            currVoucher.CreateAtShopID = createShopID
            currVoucher.ExpireDate = expireDate

            Return currVoucher
        End Function
    End Class

    ''' <summary>
    ''' The source tag each history insert records: order discount, redeem, or web and other
    ''' creation.
    ''' </summary>
    Friend Const CREATEFROM_DISCOUNT As Integer = 1
    Friend Const CREATEFROM_REDEEM As Integer = 2
    Friend Const CREATEFROM_OTHER As Integer = 3

    ''' <summary>
    ''' Put in the six expiry digits of a number when it has no expiry; the parser checks for it
    ''' before trying to read a date.
    ''' </summary>
    Friend Const CREATE_NOEXPIREDATE As String = "123456"
    ''' <summary>
    ''' Both lengths are relied on when parsing from the right end of a decoded number, so they must
    ''' match the padding and date format used when building.
    ''' </summary>
    Private Const LEN_EXPIREDATE As Integer = 6
    Private Const LEN_COUPONCODE As Integer = 6

    ''' <summary>
    ''' Separator between the header and the shop ID; the parser looks for its last occurrence, so a
    ''' header may itself contain N.
    ''' </summary>
    Private Const DELIMITER_BETWEENHEADER As String = "N"

    ''' <summary>
    ''' Returns the encrypted number and sets voucherCouponExpireDate through ByRef, with
    ''' DateTime.MinValue meaning no expiry.
    ''' </summary>
    Private Shared Function CreateVoucherCouponNumber(ByVal shopID As Integer, ByVal currentDate As DateTime, _
                                        ByVal rVoucherCoupon As DataRow, ByVal voucherCouponID As Integer, _
                                        ByRef voucherCouponExpireDate As DateTime) As String

        ' A positive valid-days count wins over any fixed ExpireDate on the row; only when it is
        ' not positive is the fixed date, or no expiry, used.
        If rVoucherCoupon("ValidDayAfterCreate") > 0 Then
            voucherCouponExpireDate = currentDate.AddDays(rVoucherCoupon("ValidDayAfterCreate"))
        Else
            If Not IsDBNull(rVoucherCoupon("ExpireDate")) Then
                voucherCouponExpireDate = rVoucherCoupon("ExpireDate")
            Else
                voucherCouponExpireDate = DateTime.MinValue
            End If
        End If

        Dim sExpireDate As String
        If voucherCouponExpireDate = DateTime.MinValue Then
            sExpireDate = CREATE_NOEXPIREDATE
        Else
            ' Month, two-digit year, then day, for example month 03, day 07 of a year ending 24
            ' gives 032407; InvariantCulture keeps the digits independent of the thread culture.
            sExpireDate = voucherCouponExpireDate.ToString("MMyydd", CultureInfo.InvariantCulture)
        End If

        ' Left-pads the running ID with zeros to six digits, so 345 becomes 000345; IDs already
        ' six or more digits long are left unchanged.
        Dim strVoucherCouponID As String = CStr(voucherCouponID)
        While Len(strVoucherCouponID) < LEN_COUPONCODE
            strVoucherCouponID = "0" & strVoucherCouponID
        End While


        Dim sCouponNumber As String
        ' VB & turns the row's header and the integer shop ID into text; with header AB, shop 12,
        ' ID 345 and the expiry above, the plain string is ABN12000345032407 before encryption.
        sCouponNumber = rVoucherCoupon("VoucherHeader") & DELIMITER_BETWEENHEADER & shopID & strVoucherCouponID & sExpireDate

        'Encrypt string
        sCouponNumber = pRoMiSeUtil.pRoMiSeUtil.ReturnpRoMiSeEnCryptString(sCouponNumber)

        Return sCouponNumber

    End Function

#Region "Coupon Number/Voucher Number by Create From Order Detail"

    ''' <summary>
    ''' Gives numbers to every order coupon/voucher row of a transaction that has none yet, then
    ''' logs the batch as discount-created; the caller owns objTrans, and on an exception this
    ''' method only returns False with the exception text, leaving the rollback to the caller.
    ''' </summary>
    Public Shared Function GenerateVoucherCouponNumberFromOrderCouponVoucherFront(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal transID As Integer, ByVal transComID As Integer, _
                                       ByVal currentDate As DateTime, ByVal createDateTime As String, ByRef resultText As String) As Boolean


        Try
            Dim dtOrderCouponVoucher As DataTable
            dtOrderCouponVoucher = CreateCouponVoucherSQL.GetNotGenerateFromOrderCouponVoucher(dbUtil, objCnn, objTrans, transID, transComID)
            ' No pending rows is a success with nothing to do, and no history row is written.
            If dtOrderCouponVoucher.Rows.Count = 0 Then
                resultText = ""
                Return True
            End If

            Dim sCurrentDate As String
            sCurrentDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(currentDate)

            'Get Voucher Coupon Type ID for get Coupon Running Number
            Dim sVoucherCouponTypeID As String
            Dim loop1 As Integer

            sVoucherCouponTypeID = ""
            ' Joins the type IDs into a SQL list, so types 4 and 7 give "4, 7, ", and the next
            ' step trims the trailing comma and space to "4, 7".
            For loop1 = 0 To dtOrderCouponVoucher.Rows.Count - 1
                sVoucherCouponTypeID = sVoucherCouponTypeID & dtOrderCouponVoucher.Rows(loop1)("VoucherTypeID") & ", "
            Next
            If sVoucherCouponTypeID = "" Then
                sVoucherCouponTypeID = "-1"
            Else
                sVoucherCouponTypeID = Mid(sVoucherCouponTypeID, 1, Len(sVoucherCouponTypeID) - 2)
            End If

            Dim dtCouponVoucher As DataTable
            Dim rCouponVoucher() As DataRow

            dtCouponVoucher = CreateCouponVoucherSQL.GetCreateNextVoucherCouponDetail(dbUtil, objCnn, objTrans, sVoucherCouponTypeID, sCurrentDate)

            Dim sCouponVoucherNo As String
            Dim voucherCouponID As Integer
            Dim voucherCouponExpireDate As DateTime
            Dim sVoucherCouponExpireDate As String
            For loop1 = 0 To dtOrderCouponVoucher.Rows.Count - 1
                ' Each order row is matched to its type's detail row in memory; rows whose type
                ' has no detail are skipped and keep no number.
                rCouponVoucher = dtCouponVoucher.Select("VoucherTypeID = " & dtOrderCouponVoucher.Rows(loop1)("VoucherTypeID"))
                If rCouponVoucher.Length <> 0 Then
                    voucherCouponID = CreateCouponVoucherSQL.GetNextCouponVoucherID(dbUtil, objCnn, objTrans, rCouponVoucher(0)("VoucherTypeID"), shopID)
                    sCouponVoucherNo = CreateVoucherCouponNumber(shopID, currentDate, rCouponVoucher(0), voucherCouponID, voucherCouponExpireDate)

                    ' The expiry goes to the update as the literal text NULL or as a MySQL date
                    ' string, so MinValue becomes a database NULL rather than a minimum date.
                    If voucherCouponExpireDate = DateTime.MinValue Then
                        sVoucherCouponExpireDate = "NULL"
                    Else
                        sVoucherCouponExpireDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(voucherCouponExpireDate)
                    End If

                    ' CreateID picks the order row that receives the number, the type's TypeID and
                    ' the expiry.
                    CreateCouponVoucherSQL.UpdateCreateCouponVoucherNoInOrderCouponVoucher(dbUtil, objCnn, objTrans, transID, transComID, dtOrderCouponVoucher.Rows(loop1)("CreateID"), sCouponVoucherNo, rCouponVoucher(0)("TypeID"), sVoucherCouponExpireDate)
                End If
            Next

            CreateCouponVoucherSQL.InsertHistoryCreateCouponVoucherFromOrderCreateCouponVoucher(dbUtil, objCnn, objTrans, shopID, transID, transComID, createDateTime, CREATEFROM_DISCOUNT)

        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Generates one number for a voucher type inside the caller's transaction, setting both the
    ''' expiry and the number through ByRef. False with empty resultText means no detail row was
    ''' found. False with text means an exception occurred.
    ''' </summary>
    Public Shared Function GenerateVoucherCouponNumberFromVoucherDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal voucherTypeID As Integer, _
                                        ByVal currentDate As DateTime, ByRef voucherCouponExpireDate As DateTime, _
                                        ByRef voucherCouponNo As String, ByRef resultText As String) As Boolean

        Dim dtCouponVoucher As DataTable

        Try
            Dim voucherCouponID As Integer

            Dim sCurrentDate As String
            sCurrentDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(currentDate)

            dtCouponVoucher = CreateCouponVoucherSQL.GetCreateNextVoucherCouponDetail(dbUtil, objCnn, objTrans, voucherTypeID, sCurrentDate)
            If dtCouponVoucher.Rows.Count <> 0 Then
                voucherCouponID = CreateCouponVoucherSQL.GetNextCouponVoucherID(dbUtil, objCnn, objTrans, voucherTypeID, shopID)
                voucherCouponNo = CreateVoucherCouponNumber(shopID, currentDate, dtCouponVoucher.Rows(0), voucherCouponID, voucherCouponExpireDate)

            Else
                voucherCouponNo = ""
                resultText = ""
                Return False
            End If
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True


    End Function

    ''' <summary>
    ''' Both wrappers call the same history insert and differ only in the source tag, redeem or
    ''' other.
    ''' </summary>
    Public Shared Function InsertHistoryOfCreateCouponVoucherFromRedeemOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal redeemTransID As Integer, ByVal redeemTransComID As Integer, _
                                            ByVal createDateTime As String) As Integer
        Return CreateCouponVoucherSQL.InsertHistoryCreateCouponVoucherFromRedeemOrderDetail(dbUtil, objCnn, objTrans, shopID, redeemTransID, redeemTransComID, createDateTime, CREATEFROM_REDEEM)
    End Function

    Public Shared Function InsertHistoryOfCreateCouponVoucherFromRedeemOrderDetailFromWebSale(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal redeemTransID As Integer, ByVal redeemTransComID As Integer, _
                                           ByVal createDateTime As String) As Integer
        Return CreateCouponVoucherSQL.InsertHistoryCreateCouponVoucherFromRedeemOrderDetail(dbUtil, objCnn, objTrans, shopID, redeemTransID, redeemTransComID, createDateTime, CREATEFROM_OTHER)
    End Function

#End Region

    ''' <summary>
    ''' Generates noCreateCouponVoucher numbers for one type in its own serializable transaction and
    ''' logs each as web-created; the caller passes an open connection with no active transaction.
    ''' </summary>
    Public Shared Function GenerateListOfVoucherCouponNumber(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal voucherTypeID As Integer, _
                                        ByVal currentDate As DateTime, ByVal noCreateCouponVoucher As Integer, _
                                        ByRef voucherCouponExpireDate() As DateTime, _
                                        ByRef voucherCouponNo() As String, ByRef resultText As String) As Boolean

        Dim objTrans As MySqlTransaction
        Dim bIsNoGenerateSuccess As Boolean
        ' The output arrays are rebuilt to exactly noCreateCouponVoucher entries filled with ""
        ' and MinValue, so callers get arrays of that length even when generation fails; zero or a
        ' negative count leaves them empty.
        ReDim voucherCouponNo(-1)
        ReDim voucherCouponExpireDate(-1)

        For loopGenerate As Integer = 0 To noCreateCouponVoucher - 1
            ReDim Preserve voucherCouponNo(voucherCouponNo.Length)
            voucherCouponNo(voucherCouponNo.Length - 1) = ""
            ReDim Preserve voucherCouponExpireDate(voucherCouponExpireDate.Length)
            voucherCouponExpireDate(voucherCouponExpireDate.Length - 1) = DateTime.MinValue
        Next

        Dim dtCouponVoucher As DataTable
        Dim voucherCouponID As Integer
        Dim sCurrentDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(currentDate)
        Dim sVoucherCouponExpireDate As String
        ' Server time is read once before the transaction starts, so every history row in the
        ' batch shares the same timestamp.
        Dim sCurrentDateTime As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(dbUtil, objCnn))
        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)

        Try

            dtCouponVoucher = CreateCouponVoucherSQL.GetCreateNextVoucherCouponDetail(dbUtil, objCnn, objTrans, voucherTypeID, sCurrentDate)
            If dtCouponVoucher.Rows.Count <> 0 Then
                For loopGenerate As Integer = 0 To noCreateCouponVoucher - 1
                    ' A new running ID is requested for each voucher within the same transaction,
                    ' so a rollback discards the whole batch together.
                    voucherCouponID = CreateCouponVoucherSQL.GetNextCouponVoucherID(dbUtil, objCnn, objTrans, voucherTypeID, shopID)
                    voucherCouponNo(loopGenerate) = CreateVoucherCouponNumber(shopID, currentDate, dtCouponVoucher.Rows(0), voucherCouponID, voucherCouponExpireDate(loopGenerate))

                    If voucherCouponExpireDate(loopGenerate) = DateTime.MinValue Then
                        sVoucherCouponExpireDate = "NULL"
                    Else
                        sVoucherCouponExpireDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(voucherCouponExpireDate(loopGenerate))
                    End If


                    CreateCouponVoucherSQL.InsertHistoryCreateCouponVoucherFromWeb(dbUtil, objCnn, objTrans, shopID, voucherTypeID, voucherCouponNo(loopGenerate), dtCouponVoucher.Rows(0)("TypeID"), sVoucherCouponExpireDate, _
                                                                                            sCurrentDateTime, CREATEFROM_OTHER)
                Next
                ' The flag is True only when the type has no detail row; that case still commits,
                ' having written nothing, and then returns False below.
                bIsNoGenerateSuccess = False
            Else
                bIsNoGenerateSuccess = True
            End If

            objTrans.Commit()
        Catch ex As Exception
            ' Any failure undoes every ID and history row of the batch, and the number arrays keep
            ' whatever was filled in before the error.
            objTrans.Rollback()

            resultText = ex.ToString

            Return False
        End Try


        If bIsNoGenerateSuccess = True Then
            resultText = "Voucher Detail Not Found."
            Return False
        Else
            resultText = ""
            Return True
        End If


    End Function

    ''' <summary>
    ''' Reverses CreateVoucherCouponNumber and returns False on a short or invalid encrypted string,
    ''' a non-numeric expiry or shop ID, or a missing N separator; an expiry that is numeric but not
    ''' a real date becomes MinValue instead of failing.
    ''' </summary>
    Public Shared Function RetrieveNextCouponVoucherInformation(ByVal nextCouponVoucherNumber As String, _
                                        ByRef nextCouponVoucherInfo As NextCouponVoucher_Data) As Boolean
        nextCouponVoucherNumber = UCase(nextCouponVoucherNumber)
        'Security Code(5 Digits) + Coupon Header + Shop ID + CouponCode + ExpiredDate(6 Digits)
        nextCouponVoucherInfo = New NextCouponVoucher_Data

        Dim shopID As Integer
        Dim expireDate As Date 'dd/mm/yyyy
        Dim noToParse As Integer
        Dim remain As String
        Dim codeDay As String
        Dim codeMonth As String
        Dim codeYear As String
        Dim codeYearHeader As String

        Dim couponVoucherAfterHeader As String

        Dim sErrorReturnText As String = ""

        'ExpiredDate(6 Digits from right) = CreateNoExpireDate means No Expire
        noToParse = Len(nextCouponVoucherNumber)
        ' The check applies to the encrypted input, which must be longer than fifteen characters.
        If noToParse <= 15 Then
            Return False
        End If

        ' On success the validation call hands the decoded text back through sErrorReturnText, and
        ' from here on both variables hold that decoded string.
        If pRoMiSeUtil.pRoMiSeUtil.IsValidpRoMiSeEnCryptString(nextCouponVoucherNumber, sErrorReturnText) Then
            nextCouponVoucherNumber = sErrorReturnText
        Else
            Return False
        End If

        'Get ExpireDate
        remain = Mid(nextCouponVoucherNumber, Len(nextCouponVoucherNumber) - 5)
        If Not IsNumeric(remain) Then
            Return False
        End If

        ' From ABN12000345032407 the last six characters 032407 give month 03, year 2024 and day
        ' 07; the year is always read as 20xx.
        Select Case remain
            Case CREATE_NOEXPIREDATE
                expireDate = DateTime.MinValue
            Case Else
                'Month(2 Digits) + Year(2 Digits on 200X) + Day(2 Digits)
                codeYearHeader = "20"
                codeYear = codeYearHeader & Mid(remain, 3, 2)
                codeMonth = Mid(remain, 1, 2)
                codeDay = Mid(remain, 5, 2)

                Try
                    ' The strings go through VB's implicit conversion to integers, and an
                    ' impossible date such as month 13 throws here and is mapped to no expiry.
                    expireDate = New Date(codeYear, codeMonth, codeDay)
                Catch ex As Exception
                    expireDate = DateTime.MinValue
                End Try

        End Select

        'Get Coupon Number
        sErrorReturnText = Mid(sErrorReturnText, 1, Len(sErrorReturnText) - LEN_EXPIREDATE)

        nextCouponVoucherInfo.NextCouponVoucherNumber = sErrorReturnText
        ' After the expiry is stripped, ABN12000345 yields the running ID 000345 from its right
        ' end and ABN12 as the header-plus-shop part.
        remain = Mid(sErrorReturnText, Len(sErrorReturnText) - LEN_COUPONCODE + 1, LEN_COUPONCODE)

        'Coupon Header+ Shop ID
        couponVoucherAfterHeader = Mid(sErrorReturnText, 1, Len(sErrorReturnText) - LEN_COUPONCODE)


        'Coupon Header
        noToParse = InStrRev(couponVoucherAfterHeader, DELIMITER_BETWEENHEADER)
        If noToParse = 0 Then
            Return False
        End If

        ' Everything after the last N must be numeric, so ABN12 gives shop 12 and the header AB.
        sErrorReturnText = Mid(couponVoucherAfterHeader, noToParse + 1)
        If Not IsNumeric(sErrorReturnText) Then
            Return False
        End If

        'ShopID (On Master DB)
        shopID = CInt(sErrorReturnText)
        'Coupon Header
        couponVoucherAfterHeader = Mid(couponVoucherAfterHeader, 1, noToParse - 1)

        'Coupon No
        remain = CStr(shopID) & remain


        ' The returned coupon code is the shop ID followed by the padded ID, 12000345 in the
        ' example, and NextCouponVoucherNumber is set to the full decoded string including its
        ' expiry digits.
        nextCouponVoucherInfo = NextCouponVoucher_Data.NewNewCouponVoucher(nextCouponVoucherNumber, couponVoucherAfterHeader, remain, shopID, expireDate)

        Return True

    End Function


End Class
