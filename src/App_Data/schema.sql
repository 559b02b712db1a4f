-- Tables and stored procedures of the service's database, in MariaDB SQL.
-- run.sh loads this file into the database btdb at every start: tables are kept, procedures replaced.

CREATE TABLE IF NOT EXISTS Sysparms (
    spm_num_Id INT NOT NULL PRIMARY KEY,
    spm_num_MaxReservedWeeks INT NULL
);

-- A customer's code and password open its own vendors; every BTTEXT procedure answers only for the matching pair.
CREATE TABLE IF NOT EXISTS Customers (
    cus_num_Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    cus_str_Code VARCHAR(50) NOT NULL UNIQUE,
    cus_str_Password VARCHAR(50) NOT NULL
);

CREATE TABLE IF NOT EXISTS Vendors (
    ven_num_Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    cus_num_Id INT NOT NULL,
    ven_str_Name VARCHAR(100) NOT NULL,
    ven_str_CellNum VARCHAR(20) NULL,
    ven_str_Email VARCHAR(100) NULL,
    ven_bit_SmsOptOut BOOLEAN NOT NULL DEFAULT FALSE,
    ven_bit_IsActive BOOLEAN NOT NULL DEFAULT TRUE,
    ven_num_AmountDue DECIMAL(12,2) NOT NULL DEFAULT 0,
    FOREIGN KEY (cus_num_Id) REFERENCES Customers (cus_num_Id)
);

-- A booth rented by a vendor on a date; res_num_RentalType 1 = weekly, 2 = monthly.
CREATE TABLE IF NOT EXISTS BoothReservations (
    res_num_Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ven_num_Id INT NOT NULL,
    res_str_Booth VARCHAR(20) NOT NULL,
    res_dtm_Date DATE NOT NULL,
    res_num_RentalType INT NOT NULL,
    FOREIGN KEY (ven_num_Id) REFERENCES Vendors (ven_num_Id)
);

CREATE TABLE IF NOT EXISTS VendorNotes (
    vnt_num_Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ven_num_Id INT NOT NULL,
    vnt_str_Note TEXT NULL,
    vnt_dtm_Created DATETIME NOT NULL,
    FOREIGN KEY (ven_num_Id) REFERENCES Vendors (ven_num_Id)
);

CREATE OR REPLACE VIEW BTTEXT_CustomerVendors AS
SELECT c.cus_str_Code, c.cus_str_Password, v.ven_bit_SmsOptOut, v.ven_bit_IsActive,
       v.ven_num_Id AS VendorID, v.ven_str_Name AS VendorName, v.ven_str_CellNum AS CellNumber,
       v.ven_str_Email AS Email, v.ven_num_AmountDue AS AmountDue
FROM Customers c JOIN Vendors v ON v.cus_num_Id = c.cus_num_Id;

-- A price of an item from its date on; spr_CurrentPrice marks the one in force at a date.
CREATE TABLE IF NOT EXISTS ItemPrices (
    itp_num_Id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    itp_num_ItemId INT NOT NULL,
    itp_num_Price DECIMAL(12,2) NOT NULL,
    itp_dtm_Date DATE NOT NULL,
    itp_bit_IsCurrent BOOLEAN NOT NULL DEFAULT FALSE
);

DELIMITER //

-- SMS reaches vendors with a cell number who have not opted out; e-mail those with an address.
CREATE OR REPLACE FUNCTION BTTEXT_Reachable(pSms BOOLEAN, pCell VARCHAR(20), pEmail VARCHAR(100), pOptOut BOOLEAN)
RETURNS BOOLEAN DETERMINISTIC
    RETURN IF(pSms, COALESCE(pCell, '') <> '' AND NOT pOptOut, COALESCE(pEmail, '') <> '')//

-- A date sent as text, month/day/year, with any time after a space ignored.
CREATE OR REPLACE FUNCTION BTTEXT_TextDate(pText VARCHAR(40))
RETURNS DATE DETERMINISTIC
    RETURN STR_TO_DATE(SUBSTRING_INDEX(TRIM(pText), ' ', 1), '%m/%d/%Y')//

-- The first day of the month of a date sent as text.
CREATE OR REPLACE FUNCTION BTTEXT_MonthStart(pText VARCHAR(40))
RETURNS DATE DETERMINISTIC
    RETURN BTTEXT_TextDate(pText) - INTERVAL (DAY(BTTEXT_TextDate(pText)) - 1) DAY//

-- Reservations of one rental type from pFrom up to (not including) pTo: combined, one row per vendor
-- with its booths, or one row per booth.
CREATE OR REPLACE PROCEDURE BTTEXT_Reservations(pFrom DATE, pTo DATE, pRentalType INT, pSms BOOLEAN, pCombined BOOLEAN,
    pCode VARCHAR(50), pPassword VARCHAR(50))
BEGIN
    IF pCombined THEN
        SELECT cv.VendorID, cv.VendorName, cv.CellNumber, cv.Email,
               GROUP_CONCAT(r.res_str_Booth ORDER BY r.res_str_Booth SEPARATOR ', ') AS Booths
        FROM BTTEXT_CustomerVendors cv JOIN BoothReservations r ON r.ven_num_Id = cv.VendorID
        WHERE cv.cus_str_Code = pCode AND cv.cus_str_Password = pPassword
          AND BTTEXT_Reachable(pSms, cv.CellNumber, cv.Email, cv.ven_bit_SmsOptOut)
          AND r.res_num_RentalType = pRentalType AND r.res_dtm_Date >= pFrom AND r.res_dtm_Date < pTo
        GROUP BY cv.VendorID, cv.VendorName, cv.CellNumber, cv.Email
        ORDER BY cv.VendorName, cv.VendorID;
    ELSE
        SELECT cv.VendorID, cv.VendorName, cv.CellNumber, cv.Email, r.res_str_Booth AS Booth, r.res_dtm_Date AS ReservationDate
        FROM BTTEXT_CustomerVendors cv JOIN BoothReservations r ON r.ven_num_Id = cv.VendorID
        WHERE cv.cus_str_Code = pCode AND cv.cus_str_Password = pPassword
          AND BTTEXT_Reachable(pSms, cv.CellNumber, cv.Email, cv.ven_bit_SmsOptOut)
          AND r.res_num_RentalType = pRentalType AND r.res_dtm_Date >= pFrom AND r.res_dtm_Date < pTo
        ORDER BY cv.VendorName, r.res_str_Booth, r.res_dtm_Date;
    END IF;
END//

-- The week is the seven days from the date given; the month is the one holding the date given.
CREATE OR REPLACE PROCEDURE BTTEXT_getCombinedWeeklyReservationSMS(ParamCWPeriod DATETIME, ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50))
    CALL BTTEXT_Reservations(DATE(ParamCWPeriod), DATE(ParamCWPeriod) + INTERVAL 7 DAY, 1, TRUE, TRUE, ParamCustomerCode, ParamCustomerPassword)//
CREATE OR REPLACE PROCEDURE BTTEXT_getCombinedWeeklyReservationEMail(ParamCWPeriod DATETIME, ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50))
    CALL BTTEXT_Reservations(DATE(ParamCWPeriod), DATE(ParamCWPeriod) + INTERVAL 7 DAY, 1, FALSE, TRUE, ParamCustomerCode, ParamCustomerPassword)//
CREATE OR REPLACE PROCEDURE BTTEXT_getWeeklyReservationSMS(ParamWPeriod VARCHAR(40), ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50))
    CALL BTTEXT_Reservations(BTTEXT_TextDate(ParamWPeriod), BTTEXT_TextDate(ParamWPeriod) + INTERVAL 7 DAY, 1, TRUE, FALSE, ParamCustomerCode, ParamCustomerPassword)//
CREATE OR REPLACE PROCEDURE BTTEXT_getWeeklyReservationEmail(ParamWPeriod VARCHAR(40), ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50))
    CALL BTTEXT_Reservations(BTTEXT_TextDate(ParamWPeriod), BTTEXT_TextDate(ParamWPeriod) + INTERVAL 7 DAY, 1, FALSE, FALSE, ParamCustomerCode, ParamCustomerPassword)//
CREATE OR REPLACE PROCEDURE BTTEXT_getCombinedMonthlyReservationSMS(ParamCMPeriod VARCHAR(40), ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50))
    CALL BTTEXT_Reservations(BTTEXT_MonthStart(ParamCMPeriod), BTTEXT_MonthStart(ParamCMPeriod) + INTERVAL 1 MONTH, 2, TRUE, TRUE, ParamCustomerCode, ParamCustomerPassword)//
CREATE OR REPLACE PROCEDURE BTTEXT_getCombinedMonthlyReservationEmail(ParamCMPeriod VARCHAR(40), ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50))
    CALL BTTEXT_Reservations(BTTEXT_MonthStart(ParamCMPeriod), BTTEXT_MonthStart(ParamCMPeriod) + INTERVAL 1 MONTH, 2, FALSE, TRUE, ParamCustomerCode, ParamCustomerPassword)//
CREATE OR REPLACE PROCEDURE BTTEXT_getMontlyReservationSMS(ParamMonthlyPeriod VARCHAR(40), ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50))
    CALL BTTEXT_Reservations(BTTEXT_MonthStart(ParamMonthlyPeriod), BTTEXT_MonthStart(ParamMonthlyPeriod) + INTERVAL 1 MONTH, 2, TRUE, FALSE, ParamCustomerCode, ParamCustomerPassword)//
CREATE OR REPLACE PROCEDURE BTTEXT_getMontlyReservationEmail(ParamMonthlyPeriod VARCHAR(40), ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50))
    CALL BTTEXT_Reservations(BTTEXT_MonthStart(ParamMonthlyPeriod), BTTEXT_MonthStart(ParamMonthlyPeriod) + INTERVAL 1 MONTH, 2, FALSE, FALSE, ParamCustomerCode, ParamCustomerPassword)//

CREATE OR REPLACE PROCEDURE BTTEXT_OutstandingDues(pSms BOOLEAN, pIsActive INT, pCode VARCHAR(50), pPassword VARCHAR(50))
    SELECT VendorID, VendorName, CellNumber, Email, AmountDue FROM BTTEXT_CustomerVendors
    WHERE cus_str_Code = pCode AND cus_str_Password = pPassword AND ven_bit_IsActive = pIsActive
      AND BTTEXT_Reachable(pSms, CellNumber, Email, ven_bit_SmsOptOut) AND AmountDue > 0
    ORDER BY VendorName, VendorID//
CREATE OR REPLACE PROCEDURE BTTEXT_getVendorOutstandingDueSMS(ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50), ParamIsActiveVendor INT)
    CALL BTTEXT_OutstandingDues(TRUE, ParamIsActiveVendor, ParamCustomerCode, ParamCustomerPassword)//
CREATE OR REPLACE PROCEDURE BTTEXT_getVendorOutstandingDueEmail(ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50), ParamIsActiveVendor INT)
    CALL BTTEXT_OutstandingDues(FALSE, ParamIsActiveVendor, ParamCustomerCode, ParamCustomerPassword)//

-- Active or inactive vendors' contact rows; with a date range, only vendors holding a reservation of
-- the rental type within it (both dates included).
CREATE OR REPLACE PROCEDURE BTTEXT_Vendors(pSms BOOLEAN, pIsActive INT, pFrom DATE, pTo DATE, pRentalType INT, pCode VARCHAR(50), pPassword VARCHAR(50))
    SELECT cv.VendorID, cv.VendorName, cv.CellNumber, cv.Email FROM BTTEXT_CustomerVendors cv
    WHERE cv.cus_str_Code = pCode AND cv.cus_str_Password = pPassword AND cv.ven_bit_IsActive = pIsActive
      AND BTTEXT_Reachable(pSms, cv.CellNumber, cv.Email, cv.ven_bit_SmsOptOut)
      AND (pFrom IS NULL OR EXISTS (SELECT 1 FROM BoothReservations r WHERE r.ven_num_Id = cv.VendorID
          AND r.res_num_RentalType = pRentalType AND r.res_dtm_Date BETWEEN pFrom AND pTo))
    ORDER BY cv.VendorName, cv.VendorID//
CREATE OR REPLACE PROCEDURE BTTEXT_getVendorInfoForCustomized_SMS(ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50), ParamIsActiveVendor INT)
    CALL BTTEXT_Vendors(TRUE, ParamIsActiveVendor, NULL, NULL, NULL, ParamCustomerCode, ParamCustomerPassword)//
-- Called with and without the date range (GetVendorInfoForCustomized and GetVendorInfoForCustomizedLatest).
CREATE OR REPLACE PROCEDURE BTTEXT_getVendorInfoForCustomized_Email(ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50), ParamIsActiveVendor INT,
    ParamFromDate VARCHAR(40), ParamToDate VARCHAR(40), ParamRentalType INT)
    CALL BTTEXT_Vendors(FALSE, ParamIsActiveVendor, BTTEXT_TextDate(ParamFromDate), BTTEXT_TextDate(ParamToDate), ParamRentalType, ParamCustomerCode, ParamCustomerPassword)//
CREATE OR REPLACE PROCEDURE BTTEXT_getVendorInfoForCustomized_NewSMS(ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50), ParamIsActiveVendor INT,
    ParamFromDate VARCHAR(40), ParamToDate VARCHAR(40), ParamRentalType INT)
    CALL BTTEXT_Vendors(TRUE, ParamIsActiveVendor, BTTEXT_TextDate(ParamFromDate), BTTEXT_TextDate(ParamToDate), ParamRentalType, ParamCustomerCode, ParamCustomerPassword)//

-- One note per VendorList row (VendorID, Notes) of the DataSet XML, for the customer's own vendors.
CREATE OR REPLACE PROCEDURE BTTEXT_Insert_BtVendorNotes(xmlVendorSMSData LONGTEXT, ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50), OUT retValue VARCHAR(20))
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE saved INT DEFAULT 0;
    DECLARE total INT DEFAULT ExtractValue(xmlVendorSMSData, 'count(/NewDataSet/VendorList)');
    WHILE i <= total DO
        INSERT INTO VendorNotes (ven_num_Id, vnt_str_Note, vnt_dtm_Created)
        SELECT VendorID, REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ExtractValue(xmlVendorSMSData, CONCAT('/NewDataSet/VendorList[', i, ']/Notes')),
            '&lt;', '<'), '&gt;', '>'), '&quot;', '"'), '&apos;', ''''), '&amp;', '&'), NOW()
        FROM BTTEXT_CustomerVendors
        WHERE cus_str_Code = ParamCustomerCode AND cus_str_Password = ParamCustomerPassword
          AND CAST(VendorID AS CHAR) = TRIM(ExtractValue(xmlVendorSMSData, CONCAT('/NewDataSet/VendorList[', i, ']/VendorID')));
        SET saved = saved + ROW_COUNT();
        SET i = i + 1;
    END WHILE;
    SET retValue = IF(saved > 0, 'SUCCESS', 'FAILED');
END//

CREATE OR REPLACE PROCEDURE BTTEXT_update_BtVendorSmsOptOut(StrVedorID INT, ParamCustomerCode VARCHAR(50), ParamCustomerPassword VARCHAR(50), OUT retValue VARCHAR(20))
BEGIN
    UPDATE Vendors v JOIN Customers c ON c.cus_num_Id = v.cus_num_Id SET v.ven_bit_SmsOptOut = TRUE
    WHERE v.ven_num_Id = StrVedorID AND c.cus_str_Code = ParamCustomerCode AND c.cus_str_Password = ParamCustomerPassword;
    SET retValue = IF(ROW_COUNT() > 0, 'SUCCESS', 'FAILED');
END//

CREATE OR REPLACE PROCEDURE BTTEXT_getNumberedVendors()
    SELECT ven_num_Id AS VendorID, ven_str_Name AS VendorName, ven_str_CellNum AS CellNumber, ven_str_Email AS Email
    FROM Vendors WHERE COALESCE(ven_str_CellNum, '') <> '' ORDER BY ven_str_Name, ven_num_Id//

-- Search field: 1 = name, 2 = cell number, 3 = e-mail; the key matches any part of it.
CREATE OR REPLACE PROCEDURE BTTxt_GetSearchKeyVendors(ParamCustomerCode VARCHAR(50), paramCustomerPwd VARCHAR(50), ParamSearchdropValue INT, ParamSearchKeyValue VARCHAR(100))
    SELECT VendorID, VendorName, CellNumber, Email FROM BTTEXT_CustomerVendors
    WHERE cus_str_Code = ParamCustomerCode AND cus_str_Password = paramCustomerPwd
      AND CASE ParamSearchdropValue WHEN 1 THEN VendorName WHEN 2 THEN CellNumber WHEN 3 THEN Email END
          LIKE CONCAT('%', ParamSearchKeyValue, '%')
    ORDER BY VendorName, VendorID//

CREATE OR REPLACE PROCEDURE BTTEXT_getVendorInfoForInsertRcvSMS(ParamCustomerCode VARCHAR(50), paramCustomerPwd VARCHAR(50), ParamVendorCellNum VARCHAR(20))
    SELECT VendorID, VendorName, CellNumber, Email FROM BTTEXT_CustomerVendors
    WHERE cus_str_Code = ParamCustomerCode AND cus_str_Password = paramCustomerPwd AND CellNumber = ParamVendorCellNum
    ORDER BY VendorName, VendorID//

-- Paging for clsDBFunctions: the table, fields, criteria (with its WHERE) and ORDER BY clauses come as SQL text.
CREATE OR REPLACE PROCEDURE spr_LookupCount(IN_TABLE TEXT, IN_CRITERIA TEXT)
    EXECUTE IMMEDIATE CONCAT('SELECT COUNT(*) AS TOT FROM ', IN_TABLE, ' ', COALESCE(IN_CRITERIA, ''))//
CREATE OR REPLACE PROCEDURE spr_Distinct_LookupCount(IN_FIELD TEXT, IN_TABLE TEXT, IN_CRITERIA TEXT)
    EXECUTE IMMEDIATE CONCAT('SELECT COUNT(DISTINCT ', IN_FIELD, ') AS TOT FROM ', IN_TABLE, ' ', COALESCE(IN_CRITERIA, ''))//

-- One page: the first IN_MAXSIZE rows in the sub order, the last IN_PAGESIZE of those (taken in the
-- reversed order IN_ORDERBYMAIN1), returned in the order IN_ORDERBYMAIN2.
CREATE OR REPLACE PROCEDURE spr_PagedLookup(pDistinct BOOLEAN, IN_TABLE TEXT, IN_FIELDS TEXT, IN_ORDERBYSUB TEXT, IN_ORDERBYMAIN1 TEXT,
    IN_ORDERBYMAIN2 TEXT, IN_PAGESIZE INT, IN_MAXSIZE BIGINT, IN_CRITERIA TEXT)
    EXECUTE IMMEDIATE CONCAT('SELECT * FROM (SELECT * FROM (SELECT ', IF(pDistinct, 'DISTINCT ', ''), IN_FIELDS, ' FROM ', IN_TABLE, ' ',
        COALESCE(IN_CRITERIA, ''), ' ', COALESCE(IN_ORDERBYSUB, ''), ' LIMIT ', IN_MAXSIZE, ') AS PageSub ',
        COALESCE(IN_ORDERBYMAIN1, ''), ' LIMIT ', IN_PAGESIZE, ') AS PageMain ', COALESCE(IN_ORDERBYMAIN2, ''))//
CREATE OR REPLACE PROCEDURE spr_Lookup(IN_TABLE TEXT, IN_FIELDS TEXT, IN_ORDERBYSUB TEXT, IN_ORDERBYMAIN1 TEXT, IN_ORDERBYMAIN2 TEXT,
    IN_PAGESIZE INT, IN_MAXSIZE BIGINT, IN_CRITERIA TEXT)
    CALL spr_PagedLookup(FALSE, IN_TABLE, IN_FIELDS, IN_ORDERBYSUB, IN_ORDERBYMAIN1, IN_ORDERBYMAIN2, IN_PAGESIZE, IN_MAXSIZE, IN_CRITERIA)//
CREATE OR REPLACE PROCEDURE spr_Distinct_Lookup(IN_TABLE TEXT, IN_FIELDS TEXT, IN_ORDERBYSUB TEXT, IN_ORDERBYMAIN1 TEXT, IN_ORDERBYMAIN2 TEXT,
    IN_PAGESIZE INT, IN_MAXSIZE BIGINT, IN_CRITERIA TEXT)
    CALL spr_PagedLookup(TRUE, IN_TABLE, IN_FIELDS, IN_ORDERBYSUB, IN_ORDERBYMAIN1, IN_ORDERBYMAIN2, IN_PAGESIZE, IN_MAXSIZE, IN_CRITERIA)//

-- For each item, the latest price dated on or before dtm_LatestDate becomes the current one.
CREATE OR REPLACE PROCEDURE spr_CurrentPrice(dtm_LatestDate DATETIME)
    UPDATE ItemPrices p SET itp_bit_IsCurrent = (p.itp_num_Id <=> (SELECT q.itp_num_Id FROM ItemPrices q
        WHERE q.itp_num_ItemId = p.itp_num_ItemId AND q.itp_dtm_Date <= dtm_LatestDate
        ORDER BY q.itp_dtm_Date DESC, q.itp_num_Id DESC LIMIT 1))//

DELIMITER ;
