-- Stand-in for the Sage Line 50 company data that SageLine50 reads: the nominal ledger, with a
-- few accounts. test.sh builds stubs/sage/sage50.db from this file with the sqlite3 shell.
CREATE TABLE NOMINAL_LEDGER (
    ACCOUNT_REF VARCHAR(8) PRIMARY KEY,
    NAME VARCHAR(60) NOT NULL
);
INSERT INTO NOMINAL_LEDGER (ACCOUNT_REF, NAME) VALUES
    ('0030', 'Office Equipment'),
    ('1200', 'Bank Current Account'),
    ('4000', 'Sales Type A'),
    ('7500', 'Office Stationery');
