-- The test cases' rows, loaded by test.sh after db/schema.sql.
USE generictx;
DELETE FROM FacResponse WHERE COMPANY_IDENTIFIER = 'TESTCO';
INSERT INTO FacResponse (COMPANY_IDENTIFIER, CEDING_COMPANY_APP_NO, AsOfDate, AsOfTime, ReinsurerComments,
	CovLife_Status, CovLife_StatusTcCode, CovLife_ApprovedAmount, CovLife_MortalityFactor, CovLife_FlatExtraAmount, CovLife_FlatExtraYears, CovLife_FlatExtraPT, CovLife_OriginalFaceAmount, CovLife_ReinsuredAmount,
	CovWP_Status, CovWP_StatusTcCode, CovWP_MortalityFactor, CovADB_Status, CovADB_StatusTcCode, CovADB_MortalityFactor,
	Party1_FirstName, Party1_LastName, Party1_FullName, Party1_GovtID, Party2_FirstName, Party2_LastName, Party2_FullName, Party2_GovtID)
VALUES
	('TESTCO', 'LIFE-1', '2026-12-01', '09:30:00', 'Offer with flat extra', 'Approved', '24', 500000.00, 150, 5.00, 3, '1', 1000000.00, 500000.00,
		NULL, NULL, NULL, NULL, NULL, NULL, 'Ann', 'Lee', 'Ann Lee', '123-45-6789', 'Bob', 'Lee', 'Bob Lee', '987-65-4321'),
	('TESTCO', 'WP-1', '2026-12-02', '10:00:00', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL,
		'Declined', '35', 100, NULL, NULL, NULL, 'Cy', 'Ng', 'Cy Ng', '111-22-3333', NULL, NULL, NULL, NULL),
	('TESTCO', 'ADB-1', '2026-12-03', '11:00:00', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL,
		NULL, NULL, NULL, 'Pending', '21', NULL, 'Di', 'Ox', 'Di Ox', '444-55-6666', NULL, NULL, NULL, NULL),
	('TESTCO', 'TWICE-1', NULL, NULL, NULL, 'Approved', '24', NULL, 100, NULL, NULL, NULL, NULL, NULL,
		NULL, NULL, NULL, NULL, NULL, NULL, 'Ed', 'Twin', NULL, NULL, NULL, NULL, NULL, NULL),
	('TESTCO', 'TWICE-1', NULL, NULL, NULL, 'Declined', '35', NULL, 100, NULL, NULL, NULL, NULL, NULL,
		NULL, NULL, NULL, NULL, NULL, NULL, 'Ed', 'Twin', NULL, NULL, NULL, NULL, NULL, NULL);
