-- ObteNia's database on PostgreSQL: the requests and the XML that passes through them, and the data
-- behind the program's stored-procedure calls, each a function of the same name (see NewDal).

CREATE TABLE Request (
    Request_Id integer PRIMARY KEY,
    Request_Status integer NOT NULL DEFAULT 1,  -- 1 registered, 2 processing, 3 complete
    Request_ProcessTime timestamp,
    Request_CompleteTime timestamp,
    BankingResponseFileName text                -- the stub reply file, for DeploymentMode 0
);

CREATE TABLE RequestResponseXML (
    Id serial PRIMARY KEY,
    Request_Id integer NOT NULL REFERENCES Request ON DELETE CASCADE,
    Xml_Type integer NOT NULL,                  -- 1 response handed back, 2 request to the bank, 3 bank's reply
    Xml text,
    Saved_Time timestamp NOT NULL DEFAULT now()
);

CREATE TABLE InterfaceParameters (
    InterfaceID integer,
    Integration_Type integer,
    ParametersXML text NOT NULL,
    PRIMARY KEY (InterfaceID, Integration_Type)
);

CREATE TABLE ErrorDescription (
    RespCode text PRIMARY KEY,
    ErrorDesc text NOT NULL
);

CREATE TABLE CodeValue (
    Code text,
    KeyValue text,
    Value text NOT NULL,
    PRIMARY KEY (Code, KeyValue)
);

CREATE FUNCTION UspGetInterfaceParametersXML(InterfaceID integer, Integration_Type integer) RETURNS text
    LANGUAGE sql STABLE AS $$
    SELECT ParametersXML FROM InterfaceParameters p WHERE p.InterfaceID = $1 AND p.Integration_Type = $2
$$;

CREATE FUNCTION UspGetErrorDesc(RespCode text) RETURNS text
    LANGUAGE sql STABLE AS $$
    SELECT ErrorDesc FROM ErrorDescription e WHERE e.RespCode = $1
$$;

CREATE FUNCTION USP_GetValueByCode(Code text, KeyValue text) RETURNS TABLE (Value text)
    LANGUAGE sql STABLE AS $$
    SELECT c.Value FROM CodeValue c WHERE c.Code = $1 AND c.KeyValue = $2
$$;

-- Mode 0 account enquiry, 3 account balance, 6 balance transfer.
INSERT INTO InterfaceParameters VALUES
    (0, 13, '<Parameters><RefNoLen>16</RefNoLen></Parameters>'),
    (3, 13, '<Parameters><RefNoLen>16</RefNoLen><BankCode>001</BankCode></Parameters>'),
    (6, 13, '<Parameters><RefNoLen>20</RefNoLen><Txntype>TRF</Txntype><CommAmt>0</CommAmt><RefNoFixedVal>FT</RefNoFixedVal>'
            '<DebitAclen>16</DebitAclen><CreditAclen>16</CreditAclen><AmountMultiplier>100</AmountMultiplier>'
            '<TranAmtlen>17</TranAmtlen><CommAmtlen>17</CommAmtlen></Parameters>');

INSERT INTO ErrorDescription VALUES
    ('CommunicationFailed', 'Communication with the core banking system failed.'),
    ('XMLTransformation', 'The core banking reply could not be transformed.');

-- Branch of each account that the connector holds, for transfer reference numbers.
INSERT INTO CodeValue VALUES
    ('GetBranchCode', '1001234567', '101'),
    ('GetBranchCode', '1007654321', '102'),
    ('GetBranchCode', '20045', '205');
