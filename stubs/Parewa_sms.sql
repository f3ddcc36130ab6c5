-- Stand-in for the SMS gateway's catalog Parewa_sms: the tables the program reads and writes, and
-- sp_getbalance, which here reads the balance plainly from DATABASE_SETTING.BalDue.
CREATE TABLE IF NOT EXISTS DATABASE_SETTING (
  Customer_ID INT PRIMARY KEY,
  Database_Name VARCHAR(50),
  Send_By VARCHAR(50),
  BalDue DECIMAL(18,2) NOT NULL DEFAULT 0
);
-- The dates take the text that the program writes.
CREATE TABLE IF NOT EXISTS SMS_OUT (
  SN INT AUTO_INCREMENT PRIMARY KEY,
  Mobile_Number VARCHAR(20),
  Sent_Date VARCHAR(40),
  Sent_Status INT NOT NULL DEFAULT 0,
  SMS_Message TEXT,
  SMS_To_Send_Date VARCHAR(40),
  Customer_ID INT,
  RNO INT
);
CREATE OR REPLACE PROCEDURE sp_getbalance(IN CustomerID INT)
  SELECT BalDue FROM DATABASE_SETTING WHERE Customer_ID = CustomerID;
