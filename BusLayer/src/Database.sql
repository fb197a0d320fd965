-- The database that DataAccess uses, in MariaDB's dialect. Load it into an empty database.

CREATE TABLE Settings (
  ServerIP VARCHAR(50) NOT NULL DEFAULT '127.0.0.1',  -- '' the first address of the host's name
  Auth_Port INT NOT NULL DEFAULT 1812,
  Acc_Port INT NOT NULL DEFAULT 1813,
  Enable_Disconnect_Message BOOLEAN NOT NULL DEFAULT 0,
  Enable_Proxy BOOLEAN NOT NULL DEFAULT 0,
  Enable_VoIP BOOLEAN NOT NULL DEFAULT 0,
  Allow_PAP BOOLEAN NOT NULL DEFAULT 1,
  Allow_CHAP BOOLEAN NOT NULL DEFAULT 1,
  Allow_MSCHAP BOOLEAN NOT NULL DEFAULT 1,
  Allow_MSCHAP2 BOOLEAN NOT NULL DEFAULT 1,
  Allow_EAP_MD5 BOOLEAN NOT NULL DEFAULT 1,
  Allow_EAP_TLS BOOLEAN NOT NULL DEFAULT 1,
  Allow_EAP_MSCHAP_V2 BOOLEAN NOT NULL DEFAULT 1,
  Allow_DIGEST_DRAFT BOOLEAN NOT NULL DEFAULT 1,
  Enable_MPPE BOOLEAN NOT NULL DEFAULT 1,
  MPPE_Policy INT NOT NULL DEFAULT 1,          -- 1 encryption allowed, 2 required
  MPPE_40 BOOLEAN NOT NULL DEFAULT 1,
  MPPE_128 BOOLEAN NOT NULL DEFAULT 1,
  Enable_Notifications BOOLEAN NOT NULL DEFAULT 0,
  SMTP_Server VARCHAR(100) NOT NULL DEFAULT '',
  Notif_Start_Time VARCHAR(8) NOT NULL DEFAULT '08:00',
  Notif_Days_Befor INT NOT NULL DEFAULT 3,
  Notif_Credit_Lessthan DECIMAL(19,4) NOT NULL DEFAULT 1,
  Load_Custom_Attributes BOOLEAN NOT NULL DEFAULT 1,
  By_Seconds BOOLEAN NOT NULL DEFAULT 1,
  Log_Mode VARCHAR(10) NOT NULL DEFAULT 'Error',   -- a TraceLevel name
  Log_Errors_In_DB BOOLEAN NOT NULL DEFAULT 0,
  Acct_Interim_Interval INT NOT NULL DEFAULT 300,  -- seconds
  VoIP_Disconnect_Causes_Charged VARCHAR(200) NOT NULL DEFAULT '',
  VoIP_Check_Password BOOLEAN NOT NULL DEFAULT 1,
  VoIP_Call_Origin VARCHAR(20) NOT NULL DEFAULT 'answer',
  VoIP_Call_Type VARCHAR(20) NOT NULL DEFAULT 'VoIP'
);
INSERT INTO Settings () VALUES ();

CREATE TABLE Clients (
  IP VARCHAR(50) PRIMARY KEY,
  Secret VARCHAR(100) NOT NULL,
  IncomingPort INT NOT NULL DEFAULT 0   -- where the NAS takes Disconnect-Requests; 0 none
);

CREATE TABLE Services (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(100) NOT NULL DEFAULT '',
  BillingModel INT NOT NULL DEFAULT 1,        -- 1 usage: charged from the balance
  Duration INT NOT NULL DEFAULT 0,            -- days a subscription lasts; 0 none
  StartTime VARCHAR(8) NOT NULL DEFAULT '00:00:00',  -- the daily period of MinuteFee
  EndTime VARCHAR(8) NOT NULL DEFAULT '23:59:59',
  MinuteFee DECIMAL(19,4) NOT NULL DEFAULT 0, -- in the period; below 0 not allowed then
  MinuteFee2 DECIMAL(19,4) NOT NULL DEFAULT 0, -- outside it
  KByteFee DECIMAL(19,4) NOT NULL DEFAULT 0,
  MinTime INT NOT NULL DEFAULT 0,             -- minutes a balance must cover to log in
  MinTime2 INT NOT NULL DEFAULT 0,
  Disable BOOLEAN NOT NULL DEFAULT 0,
  EnableSurcharges BOOLEAN NOT NULL DEFAULT 0
);

CREATE TABLE Customers (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  LoginID VARCHAR(100) NOT NULL UNIQUE,
  Password VARCHAR(100) NOT NULL DEFAULT '',
  ServiceID INT NOT NULL DEFAULT 0,
  Balance DECIMAL(19,4) NOT NULL DEFAULT 0,
  EndDate DATETIME NOT NULL DEFAULT '2100-01-01',
  Disable BOOLEAN NOT NULL DEFAULT 0,
  Deleted BOOLEAN NOT NULL DEFAULT 0,
  MaxConn INT NOT NULL DEFAULT 1,
  EAPType INT NOT NULL DEFAULT 4,             -- EAPTypes: 4 MD5, 13 TLS, 29 MS-CHAPv2
  IP VARCHAR(50) NOT NULL DEFAULT '',         -- Framed-IP-Address to give; '' none
  Email VARCHAR(100) NOT NULL DEFAULT '',
  Email_Sent BOOLEAN NOT NULL DEFAULT 0
);

-- EvaluateType: an EvaluationType name or number; an empty EvaluateAttribName always applies.
CREATE TABLE CustomAttribs (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  OrderId INT NOT NULL DEFAULT 0,
  ServiceID INT NOT NULL DEFAULT 0,
  CustomerID INT NOT NULL DEFAULT 0,
  AttribName VARCHAR(100) NOT NULL,
  AttribValue VARCHAR(250) NOT NULL,
  EvaluateAttribName VARCHAR(100) NOT NULL DEFAULT '',
  EvaluateType VARCHAR(20) NOT NULL DEFAULT 'EqualTo',
  EvaluateValue VARCHAR(250) NOT NULL DEFAULT ''
);

CREATE TABLE Surcharges (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  OrderId INT NOT NULL DEFAULT 0,
  ServiceID INT NOT NULL,
  Surcharge DECIMAL(19,4) NOT NULL,
  SurchargeType INT NOT NULL DEFAULT 1,       -- SurchargeType.Cents 1 adds to the minute fees; else once a call
  EvaluateAttribName VARCHAR(100) NOT NULL DEFAULT '',
  EvaluateType VARCHAR(20) NOT NULL DEFAULT 'EqualTo',
  EvaluateValue VARCHAR(250) NOT NULL DEFAULT ''
);

-- One column for each attribute of the LogColumns setting.
CREATE TABLE PacketLog (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  `Date` DATETIME NOT NULL,
  PacketType VARCHAR(30) NOT NULL,
  TargetIP VARCHAR(50) NOT NULL DEFAULT '',
  `User-Name` VARCHAR(100),
  `NAS-IP-Address` VARCHAR(50),
  `NAS-Port` VARCHAR(20),
  `Framed-IP-Address` VARCHAR(50),
  `Acct-Status-Type` VARCHAR(20),
  `Acct-Session-Id` VARCHAR(100),
  `Acct-Session-Time` VARCHAR(20)
);

-- The open connections.
CREATE TABLE Connected (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  LoginID VARCHAR(100) NOT NULL,
  NasIP VARCHAR(50) NOT NULL,
  NasPort VARCHAR(20) NOT NULL DEFAULT '',
  IP VARCHAR(50) NOT NULL DEFAULT '',
  AcctSessionID VARCHAR(100) NOT NULL DEFAULT '',
  StartTime DATETIME NOT NULL,
  LastUpdated DATETIME NOT NULL,
  SessionTime INT NOT NULL DEFAULT 0,   -- seconds, as the NAS last reported
  Upload BIGINT NOT NULL DEFAULT 0,
  Download BIGINT NOT NULL DEFAULT 0,
  Disconnected BOOLEAN NOT NULL DEFAULT 0
);

-- The usage of each closed connection.
CREATE TABLE Usages (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  CustomerID INT,
  ServiceID INT,
  LoginID VARCHAR(100) NOT NULL,
  NasIP VARCHAR(50) NOT NULL DEFAULT '',
  NasPort VARCHAR(20) NOT NULL DEFAULT '',
  IP VARCHAR(50) NOT NULL DEFAULT '',
  AcctSessionID VARCHAR(100) NOT NULL DEFAULT '',
  StartTime DATETIME NOT NULL,
  StopTime DATETIME NOT NULL,
  SessionTime INT NOT NULL,
  Upload BIGINT NOT NULL,
  Download BIGINT NOT NULL,
  TerminationCause INT NOT NULL,
  VoIP BOOLEAN NOT NULL,
  DialedNumber VARCHAR(50) NOT NULL DEFAULT '',
  CallingStationID VARCHAR(50) NOT NULL DEFAULT ''
);

-- Error messages; PreviousID chains the pieces of one message.
CREATE TABLE ErrorLog (
  ID INT AUTO_INCREMENT PRIMARY KEY,
  `Date` DATETIME NOT NULL,
  Message VARCHAR(100) NOT NULL,
  PreviousID INT NOT NULL DEFAULT 0
);

DELIMITER //

-- DataAccess sends times as 'yyyyMMdd HH:mm:ss.fff'.
CREATE FUNCTION ToTime(Value VARCHAR(30)) RETURNS DATETIME DETERMINISTIC
  RETURN STR_TO_DATE(LEFT(Value, 17), '%Y%m%d %H:%i:%s') //

-- VoIP and DialedNumber are taken as sent: every login has one rate.
CREATE PROCEDURE GetLoginInfo(p_LoginID VARCHAR(100), p_VoIP INT, p_DialedNumber VARCHAR(50))
  SELECT IF(C.ServiceID <> 0 AND S.ID IS NULL, NULL, C.ID) AS CustomerID, C.Password, C.Disable, C.MaxConn, C.EndDate,
         (SELECT COUNT(*) FROM Connected WHERE LoginID = C.LoginID AND Disconnected = 0) AS Connections,
         C.Balance, C.ServiceID, C.EAPType, S.BillingModel, S.StartTime, S.EndTime, S.MinuteFee, S.MinTime, S.MinTime2,
         S.KByteFee, S.MinuteFee2, S.Disable AS ServiceDisable, C.IP, S.EnableSurcharges
  FROM Customers C LEFT JOIN Services S ON S.ID = C.ServiceID
  WHERE C.LoginID = p_LoginID AND C.Deleted = 0 //

CREATE PROCEDURE SetConnectedInfo(p_LoginID VARCHAR(100), p_NasIP VARCHAR(50), p_NasPort VARCHAR(20), p_IP VARCHAR(50), p_AcctSessionId VARCHAR(100), p_StartTime VARCHAR(30))
  INSERT INTO Connected (LoginID, NasIP, NasPort, IP, AcctSessionID, StartTime, LastUpdated)
  VALUES (p_LoginID, p_NasIP, p_NasPort, p_IP, p_AcctSessionId, ToTime(p_StartTime), NOW()) //

-- Updates the open connection (1 row); a connection not yet known is inserted, started TotalTime ago.
CREATE PROCEDURE SetInterim(p_LoginID VARCHAR(100), p_NasIP VARCHAR(50), p_NasPort VARCHAR(20), p_AcctSessionId VARCHAR(100),
                            p_TotalTime INT, p_OutOctets BIGINT, p_InOctets BIGINT, p_Time VARCHAR(30), p_BySeconds INT)
BEGIN
  UPDATE Connected SET SessionTime = p_TotalTime, Upload = p_InOctets, Download = p_OutOctets, LastUpdated = ToTime(p_Time)
  WHERE LoginID = p_LoginID AND NasIP = p_NasIP AND AcctSessionID = p_AcctSessionId;
  IF ROW_COUNT() = 0 THEN
    INSERT INTO Connected (LoginID, NasIP, NasPort, AcctSessionID, StartTime, LastUpdated, SessionTime, Upload, Download)
    VALUES (p_LoginID, p_NasIP, p_NasPort, p_AcctSessionId, ToTime(p_Time) - INTERVAL p_TotalTime SECOND, ToTime(p_Time), p_TotalTime, p_InOctets, p_OutOctets);
  END IF;
END //

CREATE PROCEDURE SetDisconnect(p_LoginID VARCHAR(100), p_NasIP VARCHAR(50), p_NasPort VARCHAR(20), p_AcctSessionId VARCHAR(100), p_Time VARCHAR(30), p_TotalTime INT)
  UPDATE Connected SET Disconnected = 1, SessionTime = GREATEST(SessionTime, p_TotalTime)
  WHERE LoginID = p_LoginID AND NasIP = p_NasIP AND AcctSessionID = p_AcctSessionId //

-- Closes the connection, records its usage and returns what rating it needs: the seconds (minutes
-- unless BySeconds) inside the service's daily StartTime-EndTime period and outside it, and the
-- traffic in KB.
CREATE PROCEDURE SetStop(p_LoginID VARCHAR(100), p_VoIP INT, p_DialedNumber VARCHAR(50), p_CallingStationID VARCHAR(50), p_IP VARCHAR(50),
                         p_AcctSessionId VARCHAR(100), p_TerminationCause INT, p_TotalTime INT, p_OutOctets BIGINT, p_InOctets BIGINT,
                         p_StopTime VARCHAR(30), p_BySeconds INT)
BEGIN
  DECLARE v_Stop DATETIME DEFAULT ToTime(p_StopTime);
  DECLARE v_Start DATETIME DEFAULT v_Stop - INTERVAL p_TotalTime SECOND;
  DECLARE v_At DATETIME DEFAULT v_Start;
  DECLARE v_Next DATETIME;
  DECLARE v_Inside INT DEFAULT 0;
  DECLARE v_NasIP, v_NasPort VARCHAR(50) DEFAULT '';
  DECLARE v_CustomerID, v_ServiceID INT;
  DECLARE v_From, v_To VARCHAR(8);
  SELECT NasIP, NasPort INTO v_NasIP, v_NasPort FROM Connected WHERE LoginID = p_LoginID AND AcctSessionID = p_AcctSessionId LIMIT 1;
  SELECT C.ID, S.ID, S.StartTime, S.EndTime INTO v_CustomerID, v_ServiceID, v_From, v_To
  FROM Customers C JOIN Services S ON S.ID = C.ServiceID WHERE C.LoginID = p_LoginID LIMIT 1;
  WHILE v_At < v_Stop AND v_From IS NOT NULL DO
    SET v_Next = LEAST(v_Stop, DATE(v_At) + INTERVAL 1 DAY);
    SET v_Inside = v_Inside + GREATEST(0, TIMESTAMPDIFF(SECOND, GREATEST(v_At, TIMESTAMP(DATE(v_At), v_From)), LEAST(v_Next, TIMESTAMP(DATE(v_At), v_To))));
    SET v_At = v_Next;
  END WHILE;
  DELETE FROM Connected WHERE LoginID = p_LoginID AND AcctSessionID = p_AcctSessionId;
  INSERT INTO Usages (CustomerID, ServiceID, LoginID, NasIP, NasPort, IP, AcctSessionID, StartTime, StopTime, SessionTime, Upload, Download,
                      TerminationCause, VoIP, DialedNumber, CallingStationID)
  VALUES (v_CustomerID, v_ServiceID, p_LoginID, v_NasIP, v_NasPort, p_IP, p_AcctSessionId, v_Start, v_Stop, p_TotalTime, p_InOctets, p_OutOctets,
          p_TerminationCause, p_VoIP, p_DialedNumber, p_CallingStationID);
  SELECT v_CustomerID AS CustomerID, v_ServiceID AS ServiceID, CEIL((p_InOctets + p_OutOctets) / 1024) AS Bandwidth, S.KByteFee,
         IF(p_BySeconds, v_Inside, CEIL(v_Inside / 60)) AS Seconds1,
         IF(p_BySeconds, p_TotalTime - v_Inside, CEIL((p_TotalTime - v_Inside) / 60)) AS Seconds2,
         S.MinuteFee AS MinuteFee1, S.MinuteFee2, S.EnableSurcharges
  FROM (SELECT 1) One LEFT JOIN Services S ON S.ID = v_ServiceID;
END //

CREATE PROCEDURE DecreaseBalance(p_CustomerID INT, p_UsageAmount DECIMAL(19,4))
  UPDATE Customers SET Balance = Balance - p_UsageAmount WHERE ID = p_CustomerID //

CREATE PROCEDURE WriteLogEntry(p_Message VARCHAR(100), p_ErrorID INT)
BEGIN
  INSERT INTO ErrorLog (`Date`, Message, PreviousID) VALUES (NOW(), p_Message, p_ErrorID);
  SELECT LAST_INSERT_ID() AS ID;
END //

-- Open connections that no accounting packet has updated for twice the interim interval.
CREATE PROCEDURE DisconnectedUsers()
  SELECT LoginID, NasIP, NasPort, IP, AcctSessionID, LastUpdated, SessionTime AS Minutes, Upload, Download
  FROM Connected
  WHERE LastUpdated < NOW() - INTERVAL 2 * (SELECT Acct_Interim_Interval FROM Settings LIMIT 1) SECOND //

CREATE PROCEDURE ConnectedUsersToCheck()
  SELECT K.LoginID, K.IP, K.NasIP, K.NasPort, K.AcctSessionID, K.StartTime, C.Balance, S.StartTime AS ServiceStart, S.EndTime AS ServiceEnd,
         S.MinuteFee, S.MinuteFee2, S.KByteFee, C.EndDate AS ExpirationDate, S.BillingModel
  FROM Connected K JOIN Customers C ON C.LoginID = K.LoginID JOIN Services S ON S.ID = C.ServiceID
  WHERE K.Disconnected = 0 //

-- Customers whose balance or service is no longer low or ending may be notified again.
CREATE PROCEDURE Maintenance()
  UPDATE Customers SET Email_Sent = 0
  WHERE Email_Sent = 1 AND Balance >= (SELECT Notif_Credit_Lessthan FROM Settings LIMIT 1)
    AND EndDate > NOW() + INTERVAL (SELECT Notif_Days_Befor FROM Settings LIMIT 1) DAY //

DELIMITER ;
