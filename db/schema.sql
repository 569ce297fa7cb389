-- The reinsurer's case data that Response.aspx reads (Response_DBView in src/Web.config),
-- and a login that may only read it (Response_DBConnection).
CREATE DATABASE IF NOT EXISTS generictx;
USE generictx;

CREATE TABLE IF NOT EXISTS FacResponse (
	COMPANY_IDENTIFIER VARCHAR(50) NOT NULL,
	CEDING_COMPANY_APP_NO VARCHAR(50) NOT NULL,
	AsOfDate VARCHAR(10),
	AsOfTime VARCHAR(8),
	ReinsurerComments VARCHAR(2000),
	CovLife_Status VARCHAR(50),
	CovLife_StatusTcCode VARCHAR(10),
	CovLife_ApprovedAmount DECIMAL(15,2),
	CovLife_MortalityFactor INT,
	CovLife_FlatExtraAmount DECIMAL(9,2),
	CovLife_FlatExtraYears INT,
	CovLife_FlatExtraPT VARCHAR(10),
	CovLife_OriginalFaceAmount DECIMAL(15,2),
	CovLife_ReinsuredAmount DECIMAL(15,2),
	CovWP_Status VARCHAR(50),
	CovWP_StatusTcCode VARCHAR(10),
	CovWP_ApprovedAmount DECIMAL(15,2),
	CovWP_MortalityFactor INT,
	CovWP_FlatExtraAmount DECIMAL(9,2),
	CovWP_FlatExtraYears INT,
	CovWP_FlatExtraPT VARCHAR(10),
	CovWP_OriginalFaceAmount DECIMAL(15,2),
	CovWP_ReinsuredAmount DECIMAL(15,2),
	CovADB_Status VARCHAR(50),
	CovADB_StatusTcCode VARCHAR(10),
	CovADB_ApprovedAmount DECIMAL(15,2),
	CovADB_MortalityFactor INT,
	CovADB_FlatExtraAmount DECIMAL(9,2),
	CovADB_FlatExtraYears INT,
	CovADB_FlatExtraPT VARCHAR(10),
	CovADB_OriginalFaceAmount DECIMAL(15,2),
	CovADB_ReinsuredAmount DECIMAL(15,2),
	Party1_FirstName VARCHAR(50),
	Party1_LastName VARCHAR(50),
	Party1_FullName VARCHAR(100),
	Party1_GovtID VARCHAR(20),
	Party2_FirstName VARCHAR(50),
	Party2_LastName VARCHAR(50),
	Party2_FullName VARCHAR(100),
	Party2_GovtID VARCHAR(20)
);

CREATE USER IF NOT EXISTS 'generictx'@'localhost' IDENTIFIED BY 'generictx';
GRANT SELECT ON generictx.* TO 'generictx'@'localhost';
