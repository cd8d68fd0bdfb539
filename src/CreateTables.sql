-- マイナンバー・オプション免許のテーブル
CREATE TABLE M_CmmNumberSaibanList (
    JimushoID varchar(10) NOT NULL,
    KomonsakiID char(5) NOT NULL,
    NumberKey varchar(20) NOT NULL,
    CurrentNumber int NULL,
    StartNumber int NULL,
    EndNumber int NULL,
    LoopFlg bit NULL,
    LastUpdateUserID varchar(80) NULL,
    LastUpdateTime datetime NULL,
    PRIMARY KEY (JimushoID, KomonsakiID, NumberKey)
);

CREATE TABLE M_CmmNumberLogSaibanList (
    JimushoID varchar(10) NOT NULL,
    NumberKey varchar(20) NOT NULL,
    Nendo int NOT NULL,
    CurrentNumber int NULL,
    StartNumber int NULL,
    EndNumber int NULL,
    LoopFlg bit NULL,
    LastUpdateUserID varchar(80) NULL,
    LastUpdateTime datetime NULL,
    PRIMARY KEY (JimushoID, NumberKey, Nendo)
);

CREATE TABLE M_CmmNumberBasicInfo (
    JimushoID varchar(10) NOT NULL,
    KomonsakiID char(5) NOT NULL,
    NumberID int NOT NULL,
    Number nvarchar(100) NULL,
    LastUpdateUserID varchar(80) NULL,
    LastUpdateTime datetime NULL,
    PRIMARY KEY (JimushoID, KomonsakiID, NumberID)
);

CREATE TABLE M_CmmNumberInfo (
    JimushoID varchar(10) NOT NULL,
    KomonsakiID char(5) NOT NULL,
    NumberID int NOT NULL,
    HyojiID varchar(20) NULL,
    NumberShoriID int NULL,
    DataKubun int NULL,
    Name nvarchar(100) NULL,
    Address nvarchar(200) NULL,
    HonninKakunin bit NULL,
    Biko nvarchar(200) NULL,
    JugyoinNumberID int NULL,
    RowVersion int NULL,
    LastUpdateUserID varchar(80) NULL,
    LastUpdateTime datetime NULL,
    PRIMARY KEY (JimushoID, KomonsakiID, NumberID)
);

CREATE TABLE M_CmmNumberYoshikiInfo (
    JimushoID varchar(10) NOT NULL,
    KomonsakiID char(5) NOT NULL,
    NumberID int NOT NULL,
    LastUpdateUserID varchar(80) NULL,
    LastUpdateTime datetime NULL,
    PRIMARY KEY (JimushoID, KomonsakiID, NumberID)
);

CREATE TABLE M_CmmNumberExcelPassword (
    JimushoID varchar(10) NOT NULL,
    KomonsakiID char(5) NOT NULL,
    NumberID int NOT NULL,
    LastUpdateUserID varchar(80) NULL,
    LastUpdateTime datetime NULL,
    PRIMARY KEY (JimushoID, KomonsakiID, NumberID)
);

CREATE TABLE M_CmmNumberLogInfo (
    JimushoID varchar(10) NOT NULL,
    Nendo int NOT NULL,
    NumberLogID int NOT NULL,
    KomonsakiID char(5) NULL,
    NumberID int NULL,
    LastUpdateUserID varchar(80) NULL,
    LastUpdateTime datetime NULL,
    PRIMARY KEY (JimushoID, Nendo, NumberLogID)
);

CREATE TABLE M_CmmOptionLicenceInfo (
    JimushoID varchar(10) NOT NULL,
    SubSystemID varchar(20) NOT NULL,
    OptionLicenceID varchar(20) NOT NULL,
    SubSystemName varchar(20) NULL,
    SubSystemSortNumber int NULL,
    OptionLicenceName varchar(80) NULL,
    IsVersionInfoDisplay bit NULL,
    IsOptionLiscenceInfoDisplay bit NULL,
    SortNumber int NULL,
    FromKigen datetime NULL,
    ToKigen datetime NULL,
    LicenceType varchar(10) NULL,
    LastUpdateUserID varchar(80) NULL,
    LastUpdateTime datetime NULL,
    PRIMARY KEY (JimushoID, SubSystemID, OptionLicenceID)
);
