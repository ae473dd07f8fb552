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
