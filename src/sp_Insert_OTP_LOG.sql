-- The OTP log of database sms_azure, written by SaveSMSLog through sp_Insert_OTP_LOG.
CREATE TABLE OTP_LOG (
    ID INT IDENTITY PRIMARY KEY,
    MobileNo NVARCHAR(20),
    TemplateID NVARCHAR(50),
    OTP NVARCHAR(20),
    OTPMsg NVARCHAR(1000),
    Mode NVARCHAR(50),
    InsertedVia NVARCHAR(100),
    Remarks NVARCHAR(50),
    InsertedOn DATETIME NOT NULL DEFAULT GETDATE()
)
GO

CREATE PROCEDURE sp_Insert_OTP_LOG
    @MobileNo NVARCHAR(20), @TemplateID NVARCHAR(50), @OTP NVARCHAR(20), @OTPMsg NVARCHAR(1000),
    @Mode NVARCHAR(50), @InsertedVia NVARCHAR(100), @Remarks NVARCHAR(50)
AS
    INSERT INTO OTP_LOG (MobileNo, TemplateID, OTP, OTPMsg, Mode, InsertedVia, Remarks)
    VALUES (@MobileNo, @TemplateID, @OTP, @OTPMsg, @Mode, @InsertedVia, @Remarks)
GO
