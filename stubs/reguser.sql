-- Stand-in for the registration server's database: the table the program writes and reads.
create table reguser (username VARCHAR(40), pwd VARCHAR(100), email VARCHAR(50), lvsuo VARCHAR(50), regtime DATETIME, type VARCHAR(10));
