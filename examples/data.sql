-- User 1 is in group 1 (M01, M02), user 2 in group 2 (M03), user 3 in none;
-- the default group 預設 holds M01 and M04; no group holds M05.
INSERT INTO sysBaseUser (PK_usrNo) VALUES (1), (2), (3);
INSERT INTO sysGroupName (PK_grpNo, grpName) VALUES (1, 'Admin'), (2, 'Clerk'), (3, '預設');
INSERT INTO sysMenuBase (PK_mnuNo, mnuMode, mnuUrl) VALUES
  ('M01', 'acmEdit', '/acm/Edit.aspx'), ('M02', 'acmList', '/acm/List.aspx'), ('M03', 'bgtList', '/bgt/List.aspx'),
  ('M04', 'Home', '/Home.aspx'), ('M05', 'sysAdmin', '/sys/Admin.aspx');
INSERT INTO sysUserPower (PK_usrNo, PK_grpNo) VALUES (1, 1), (2, 2);
INSERT INTO sysGroupData (PK_grpNo, PK_mnuNo) VALUES (1, 'M01'), (1, 'M02'), (2, 'M03'), (3, 'M01'), (3, 'M04');
