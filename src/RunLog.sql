-- The run log that the viewer writes a row to at each start (My/MyApplication.vb).
CREATE SCHEMA IF NOT EXISTS dbo;
CREATE TABLE IF NOT EXISTS dbo.EIS_CRV_RunLog (
    MachineName varchar(255),
    NTDomain varchar(255),
    NTUser varchar(255),
    VarUser varchar(255),
    ReportPath varchar(1024)
);
