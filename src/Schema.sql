-- The program's tables, in the column order that its positional INSERTs and GetValue(n) calls need.
-- T-SQL that SQL Server takes; the SQL Server stand-in in stubs/SqlServer runs it on a new SQLite file.
create table settings1 (chkauto bit, QueueHttpMessage bit, ThruInternet bit, URL nvarchar(1000), UName nvarchar(100),
    PWord nvarchar(100), ResponseAnswer nvarchar(100), webTimeout int, MobileRequest int, MobileFormat nvarchar(20),
    CountryCodes nvarchar(10), PhoneLen nvarchar(10), ChkPrependCode bit, HttpPort int);
-- The HTTP API on port 8080, the gateway and queue mode off, a gateway timeout of 30000 ms and 100 numbers a request.
insert into settings1 values (0, 0, 0, '', '', '', '', 30000, 100, '', '91', '10', 0, 8080);

create table UserManagement (UserName nvarchar(50), UPassword nvarchar(50), Validity datetime, Credit int,
    CheckActive bit, Priority nvarchar(20), Channel nvarchar(20));
create table groupmaster (groupname nvarchar(50));
create table contactmaster (mobileno nvarchar(50), groupname nvarchar(50), active bit);

create table Outbox (autono int, mobileno nvarchar(50), message nvarchar(4000), CreatedDtTime datetime,
    channel nvarchar(20), priority int, status nvarchar(20), scheme int);
create table sent (autono int, mobileno nvarchar(50), message nvarchar(4000), CreatedDtTime datetime,
    channel nvarchar(20), port nvarchar(20));
create table notsend (autono int, mobileno nvarchar(50), message nvarchar(4000), CreatedDtTime datetime,
    channel nvarchar(20), port nvarchar(20));

create table Received (autono int, mobileno nvarchar(50), message nvarchar(4000), CreatedDtTime datetime);
create table schedulesms (autono int, mobileno nvarchar(50), message nvarchar(4000), ScheduleDtTime datetime);
create table AutoreplyDetails (autono int, mobileno nvarchar(50), message nvarchar(4000), MessageDateTime datetime);
