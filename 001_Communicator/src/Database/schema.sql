-- Schema of the connector's database, created when the database file is missing.
CREATE TABLE settings (tid INTEGER PRIMARY KEY AUTOINCREMENT, section TEXT NOT NULL, name TEXT NOT NULL, value TEXT NOT NULL DEFAULT '', editable INTEGER NOT NULL DEFAULT 1);
CREATE TABLE print_ini (tid INTEGER PRIMARY KEY AUTOINCREMENT, section TEXT NOT NULL, name TEXT NOT NULL, value TEXT NOT NULL DEFAULT '', editable INTEGER NOT NULL DEFAULT 1);
CREATE TABLE request (tid INTEGER PRIMARY KEY AUTOINCREMENT, date_request TEXT NOT NULL DEFAULT '', date_start TEXT NOT NULL DEFAULT '', action TEXT NOT NULL DEFAULT '', state TEXT NOT NULL DEFAULT '', request TEXT NOT NULL DEFAULT '', htmloutput TEXT NOT NULL DEFAULT '');
CREATE TABLE modules (tid INTEGER PRIMARY KEY AUTOINCREMENT, name TEXT NOT NULL, action TEXT NOT NULL, path TEXT NOT NULL DEFAULT '', version INTEGER NOT NULL DEFAULT 0, wait_for_answer INTEGER NOT NULL DEFAULT 0, prozess_id INTEGER NOT NULL DEFAULT 0, typ INTEGER NOT NULL DEFAULT 0, time_stamp TEXT NOT NULL DEFAULT '', answer_layout TEXT NOT NULL DEFAULT '', start_layout TEXT NOT NULL DEFAULT '', progress_layout TEXT NOT NULL DEFAULT '');
CREATE TABLE history (tid INTEGER PRIMARY KEY AUTOINCREMENT, date_request TEXT NOT NULL DEFAULT '', date_start TEXT NOT NULL DEFAULT '', date_done TEXT NOT NULL DEFAULT '', action TEXT NOT NULL DEFAULT '', request TEXT NOT NULL DEFAULT '', result TEXT NOT NULL DEFAULT '', request_tid INTEGER NOT NULL DEFAULT 0);
CREATE TABLE progress (tid INTEGER PRIMARY KEY AUTOINCREMENT, date TEXT NOT NULL DEFAULT '', job_id INTEGER NOT NULL DEFAULT 0, action TEXT NOT NULL DEFAULT '', message TEXT NOT NULL DEFAULT '', data TEXT NOT NULL DEFAULT '', data_done TEXT NOT NULL DEFAULT '', progress_value INTEGER NOT NULL DEFAULT 0, ticket_server_ip TEXT NOT NULL DEFAULT '', wes TEXT NOT NULL DEFAULT '', server_job_id TEXT NOT NULL DEFAULT '', request_tid INTEGER NOT NULL DEFAULT 0);
CREATE TABLE devices (tid INTEGER PRIMARY KEY AUTOINCREMENT, type TEXT NOT NULL DEFAULT '', vendor TEXT NOT NULL DEFAULT '', product TEXT NOT NULL DEFAULT '', port TEXT NOT NULL DEFAULT '', description TEXT NOT NULL DEFAULT '', priority INTEGER NOT NULL DEFAULT 0);
CREATE TABLE fonts (tid INTEGER PRIMARY KEY AUTOINCREMENT, fontKey TEXT NOT NULL UNIQUE, fileName TEXT NOT NULL DEFAULT '');

INSERT INTO modules (name, action) VALUES ('mod_printer_ex.exe', 'print');
INSERT INTO modules (name, action) VALUES ('mod_cash.exe', 'cash');
INSERT INTO modules (name, action) VALUES ('mod_list_smartcard.exe', 'listsmartcard');
INSERT INTO modules (name, action) VALUES ('mod_list_usb.exe', 'listusb');
INSERT INTO modules (name, action) VALUES ('mod_list_windowprinter.exe', 'listwprinter');
