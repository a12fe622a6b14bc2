-- Tables that CreateCouponVoucherSQL reads and writes.
CREATE TABLE VoucherDetail (
    VoucherTypeID INT NOT NULL,
    VoucherHeader VARCHAR(20) NOT NULL DEFAULT '',
    TypeID INT NOT NULL DEFAULT 0,
    ValidDayAfterCreate INT NOT NULL DEFAULT 0,
    ExpireDate DATE NULL,
    ReuseCoupon INT NOT NULL DEFAULT 0
);

CREATE TABLE VoucherCouponAutoCreateID (
    VoucherTypeID INT NOT NULL,
    ShopID INT NOT NULL,
    NextVoucherCouponID INT NOT NULL,
    PRIMARY KEY (VoucherTypeID, ShopID)
);

CREATE TABLE OrderCreateCouponVoucherFront (
    TransactionID INT NOT NULL,
    ComputerID INT NOT NULL,
    CreateID INT NOT NULL,
    VoucherTypeID INT NOT NULL,
    CreateVoucherNo VARCHAR(50) NOT NULL DEFAULT '',
    TypeID INT NOT NULL DEFAULT 0,
    ExpireDate DATE NULL,
    CreateFromPromotionID INT NOT NULL DEFAULT 0,
    PRIMARY KEY (TransactionID, ComputerID, CreateID)
);

CREATE TABLE HistoryOfCreateCouponVoucher (
    ProductLevelID INT NOT NULL,
    TransactionID INT NOT NULL,
    ComputerID INT NOT NULL,
    CreateID INT NOT NULL,
    VoucherTypeID INT NOT NULL,
    CreateVoucherNo VARCHAR(50) NOT NULL,
    TypeID INT NOT NULL,
    CreateDateTime DATETIME NULL,
    ExpireDate DATE NULL,
    CreateFromID INT NOT NULL,
    CreateFromPromotionID INT NOT NULL
);

CREATE TABLE RedeemPointOrderDetail (
    TransactionID INT NOT NULL,
    ComputerID INT NOT NULL,
    OrderDetailID INT NOT NULL,
    RedeemID INT NOT NULL DEFAULT 0,
    VoucherTypeID INT NOT NULL DEFAULT 0,
    IsCreateVoucherCoupon INT NOT NULL DEFAULT 0,
    CreateVoucherNo VARCHAR(50) NOT NULL DEFAULT '',
    TypeID INT NOT NULL DEFAULT 0,
    VoucherExpireDate DATE NULL
);
