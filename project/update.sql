create table [update] ([_Identify] INTEGER PRIMARY KEY, updateflag VARCHAR(10), type VARCHAR(10));
insert into [update] (updateflag, type) values ('0', 'update');
insert into [update] (updateflag, type) values ('0', 'add');
