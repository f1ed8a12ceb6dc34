-- The tables that class1 reads and writes by name: the logs, users and their rights, the menu,
-- caption translations and account titles. Run once, as one batch, in the caller's database.
create table userlog (code int IDENTITY (1, 1) NOT NULL PRIMARY KEY, tablename nvarchar(50), datelog nvarchar(15), opr int, kind nvarchar(1), coderec int)
create table fieldlog (code int IDENTITY (1, 1) NOT NULL PRIMARY KEY, tablename nvarchar(50), field nvarchar(50), datelog nvarchar(15), opr int, coderec int, oldvalue nvarchar(4000))
create table AccessKind (code int IDENTITY (1, 1) NOT NULL PRIMARY KEY, name nvarchar(100))
create table users (code int IDENTITY (1, 1) NOT NULL PRIMARY KEY, username nvarchar(50), userequal int)
create table accessuser (code int IDENTITY (1, 1) NOT NULL PRIMARY KEY, opr int, kind int, expire nvarchar(15))
create table menu (code int IDENTITY (1, 1) NOT NULL PRIMARY KEY, name nvarchar(100), field nvarchar(50))
create table langtext (code int IDENTITY (1, 1) NOT NULL PRIMARY KEY, english nvarchar(255), farsi nvarchar(255), arabic nvarchar(255), kurdish nvarchar(255))
create table h_sar (code int IDENTITY (1, 1) NOT NULL PRIMARY KEY, shom nvarchar(16), title nvarchar(100))
