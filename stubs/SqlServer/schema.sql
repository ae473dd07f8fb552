-- Tables and procedures of the SQL Server stand-in, run at each start. A procedure is a row of
-- procedures: its parameters in call order and one SQLite statement run with them bound.
CREATE TABLE IF NOT EXISTS procedures (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT NOT NULL, body TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS eai_log (id INTEGER PRIMARY KEY, logged_at TEXT DEFAULT CURRENT_TIMESTAMP, logger TEXT, mode TEXT, message TEXT);
CREATE TABLE IF NOT EXISTS mail_out (id INTEGER PRIMARY KEY, mail_to TEXT, mail_from TEXT, subject TEXT, message TEXT, attachment TEXT);
CREATE TABLE IF NOT EXISTS email_address (system TEXT, message_type TEXT, direction TEXT, branch TEXT, name TEXT, address TEXT);
CREATE TABLE IF NOT EXISTS communication_info (system TEXT, message_type TEXT, direction TEXT, address TEXT);

INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_Logger', '@logger, @mode, @message',
  'INSERT INTO eai_log (logger, mode, message) VALUES (@logger, @mode, @message)');
INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_Insert_MailOut', '@mail_to, @mail_from, @subject, @message, @attachment',
  'INSERT INTO mail_out (mail_to, mail_from, subject, message, attachment) VALUES (@mail_to, @mail_from, @subject, @message, @attachment)');
INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_Get_email_address', '@system, @message_type, @direction, @branch',
  'SELECT name || '','' || address FROM email_address WHERE system = @system AND message_type = @message_type AND direction = @direction AND branch = @branch');
INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_Get_Communication_Info', '@system, @message_type, @direction',
  'SELECT address FROM communication_info WHERE system = @system AND message_type = @message_type AND direction = @direction');

-- The duplicate check (clsDupCheck.funreturnval). A stock row holds the 20 columns funreturnval
-- reads, in its order; queued assignments in CSAToday have the same columns.
CREATE TABLE IF NOT EXISTS stock (reserve_stock_number TEXT, yard TEXT, vin TEXT, status TEXT, make TEXT, year INTEGER,
  model TEXT, salvage_provider_id INTEGER, current_yard TEXT, stock_number INTEGER, claim_number TEXT,
  prior_assignment_code TEXT, field12 TEXT, field13 TEXT, recovered_theft INTEGER, parent_salvage_provider_id INTEGER,
  salvage_loss_type TEXT, field17 TEXT, field18 TEXT, on_hold INTEGER);
CREATE TABLE IF NOT EXISTS assignment_asap_pq AS SELECT * FROM stock WHERE 0;
CREATE TABLE IF NOT EXISTS loss_type (vendor_loss_cause TEXT, salvage_loss_type TEXT);
CREATE TABLE IF NOT EXISTS alternate_stock (alternate_stock_number TEXT, stock_digits INTEGER, stock_number TEXT);
CREATE TABLE IF NOT EXISTS salvage_provider (salvage_provider_id INTEGER, company TEXT, sender TEXT);
CREATE TABLE IF NOT EXISTS cross_group_access (salvage_provider_id INTEGER, other_salvage_provider_id INTEGER);

INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_Losstype_Lookup', '@vendor_loss_cause',
  'SELECT salvage_loss_type FROM loss_type WHERE vendor_loss_cause = @vendor_loss_cause');
INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_Get_Alternate_Stock', '@alternate_stock_number, @unused',
  'SELECT stock_digits || ''-'' || stock_number FROM alternate_stock WHERE alternate_stock_number = @alternate_stock_number');
INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_ASSIGNMENT_ASAP_PQ_DUP_CHECK', '@provider, @claim, @vin, @year, @make, @model, @policy, @claimant',
  'SELECT * FROM assignment_asap_pq WHERE salvage_provider_id = @provider AND ((@vin <> '''' AND vin = @vin) OR (@claim <> '''' AND claim_number = @claim))');
INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_Get_Dup_Stock', '@yard_code, @vin, @year, @make, @model, @policy, @claim, @suffix, @claimant, @provider, @parent_provider, @alternate_stock, @stock_digits, @reference_number, @flag, @response1, @response2, @response3, @response4, @response5',
  'SELECT * FROM stock WHERE (@vin <> '''' AND vin = @vin) OR (@claim <> '''' AND claim_number = @claim) OR (@alternate_stock NOT IN ('''', ''0'') AND current_yard = @alternate_stock)');
INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_Assignment_Providers_SameCompany', '@provider, @other_provider',
  'SELECT EXISTS (SELECT 1 FROM salvage_provider a JOIN salvage_provider b ON a.company = b.company WHERE a.salvage_provider_id = @provider AND b.salvage_provider_id = @other_provider)');
INSERT OR REPLACE INTO procedures VALUES ('usp_SalvageProviderAllowsCrossGroupAccess', '@provider, @other_provider',
  'SELECT EXISTS (SELECT 1 FROM cross_group_access WHERE salvage_provider_id = @provider AND other_salvage_provider_id = @other_provider)');
INSERT OR REPLACE INTO procedures VALUES ('usp_EAI_Get_Sender_From_Id', '@provider',
  'SELECT sender FROM salvage_provider WHERE salvage_provider_id = @provider');
