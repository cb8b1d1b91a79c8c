-- The tables that SysCoreFun.CheckMenuID reads: users, their groups, the groups' menus.
CREATE TABLE sysBaseUser (PK_usrNo int NOT NULL PRIMARY KEY);
CREATE TABLE sysGroupName (PK_grpNo int NOT NULL PRIMARY KEY, grpName nvarchar(50) NOT NULL);
CREATE TABLE sysMenuBase (PK_mnuNo varchar(20) NOT NULL PRIMARY KEY, mnuMode varchar(50), mnuUrl varchar(200));
CREATE TABLE sysUserPower (PK_usrNo int NOT NULL, PK_grpNo int NOT NULL, PRIMARY KEY (PK_usrNo, PK_grpNo));
CREATE TABLE sysGroupData (PK_grpNo int NOT NULL, PK_mnuNo varchar(20) NOT NULL, PRIMARY KEY (PK_grpNo, PK_mnuNo));
