-- clients: clients, contacts, projects, project types, environment variables, lookups
CREATE TABLE dbo.client (clientid integer PRIMARY KEY, clientname varchar(50), phoneno varchar(20), faxno varchar(20),
  emailaddress varchar(300), webaddress varchar(300), mailingaddress integer, billingaddress integer);
CREATE TABLE dbo.clientaddress (clientaddressid integer PRIMARY KEY, clientid integer, addressname varchar(50),
  address varchar(500), suburb varchar(50), state varchar(50), postcode varchar(10), country varchar(50));
CREATE TABLE dbo.clientcontact (clientcontactid integer PRIMARY KEY, clientid integer, title varchar(5),
  firstname varchar(30), lastname varchar(30), position integer, address integer, phoneno varchar(20),
  faxno varchar(20), mobileno varchar(20), emailaddress varchar(50));
CREATE TABLE dbo.lu_country (countryid serial PRIMARY KEY, country varchar(50));
CREATE TABLE dbo.lu_position (position integer PRIMARY KEY, positionname varchar(50));
CREATE TABLE dbo.projecttype (projecttype integer PRIMARY KEY, description varchar(20));
CREATE TABLE dbo.environmentvar (environmentvarid integer PRIMARY KEY, variablename varchar(50));
CREATE TABLE dbo.projecttypeenvvar (projecttype integer, environmentvarid integer);
CREATE TABLE dbo.project (projectid integer PRIMARY KEY, projectname varchar(50), projecttype integer, description text);
CREATE TABLE dbo.projectclient (projectclientid integer PRIMARY KEY, projectid integer, clientid integer);
CREATE TABLE dbo.projectarea (areaid integer PRIMARY KEY, projectid integer, area varchar(50));
CREATE TABLE dbo.projectversion (versionid integer PRIMARY KEY, projectid integer, version varchar(20),
  versiondate timestamp, expectedcommencement timestamp, datecommenced timestamp, expectedcompletion timestamp,
  datecompleted timestamp, internalnotes text, description text);
CREATE TABLE dbo.projectcontact (projectcontactid integer PRIMARY KEY, projectid integer, clientid integer,
  clientcontactid integer, role integer, datestarted timestamp, datefinished timestamp);
CREATE TABLE dbo.projectuser (projectuserid integer PRIMARY KEY, projectid integer, clientcontactid integer,
  datestarted timestamp, datefinished timestamp, visibletoclient boolean, role integer);
CREATE TABLE dbo.lookup (lookupid integer PRIMARY KEY, displayname varchar(50), primaryidfieldname varchar(50),
  descriptionfieldname varchar(50), listactive_procedurename varchar(128), actualtablename varchar(128),
  maintainable boolean DEFAULT true);

INSERT INTO dbo.lu_country (country) VALUES ('Australia'), ('Canada'), ('China'), ('France'), ('Germany'), ('India'),
  ('Japan'), ('New Zealand'), ('Singapore'), ('United Kingdom'), ('United States');
INSERT INTO dbo.lu_position VALUES (1, 'Director'), (2, 'Manager'), (3, 'Project Manager'), (4, 'Developer'),
  (5, 'Tester'), (6, 'Administrator');
INSERT INTO dbo.environmentvar VALUES (1, 'Operating System'), (2, 'Browser'), (3, 'Database'), (4, 'Server'), (5, 'Build');
INSERT INTO dbo.lookup VALUES (1, 'Country', 'CountryID', 'Country', 'LU_Country_All', 'LU_Country'),
  (2, 'Position', 'Position', 'PositionName', 'LU_Position_All', 'LU_Position');
INSERT INTO dbo.nextid VALUES ('Position', 6), ('EnvironmentVarID', 5);

-- lookups
CREATE FUNCTION dbo.LU_Country_All() RETURNS TABLE (CountryID integer, Country varchar) LANGUAGE sql AS
  $$ SELECT c.countryid, c.country FROM dbo.lu_country c ORDER BY 2 $$;
CREATE FUNCTION dbo.LU_Position_All() RETURNS TABLE ("position" integer, PositionName varchar) LANGUAGE sql AS
  $$ SELECT p.position, p.positionname FROM dbo.lu_position p ORDER BY 2 $$;
CREATE FUNCTION dbo.Web_LookupMaintenance_Maintainable() RETURNS TABLE (LookupID integer, DisplayName varchar) LANGUAGE sql AS
  $$ SELECT l.lookupid, l.displayname FROM dbo.lookup l WHERE l.maintainable ORDER BY 2 $$;
CREATE FUNCTION dbo.Web_LookupMaintenace_LookupProc_ByLookupID(lookupid integer) RETURNS SETOF dbo.lookup LANGUAGE sql AS
  $$ SELECT * FROM dbo.lookup l WHERE l.lookupid = $1 $$;

-- clients
CREATE FUNCTION dbo.Web_Client_GetDetail_ByClientID(clientid integer) RETURNS SETOF dbo.client LANGUAGE sql AS
  $$ SELECT * FROM dbo.client c WHERE c.clientid = $1 $$;
CREATE FUNCTION dbo.Web_Client_GetAddress_ByClientID(clientid integer) RETURNS SETOF dbo.clientaddress LANGUAGE sql AS
  $$ SELECT * FROM dbo.clientaddress a WHERE a.clientid = $1 ORDER BY a.clientaddressid $$;
CREATE FUNCTION dbo.Web_Client_GetContact_ByClientID(clientid integer) RETURNS TABLE (ClientContactID integer,
  ClientID integer, FullName text, Title varchar, FirstName varchar, LastName varchar, "position" integer, Address integer,
  PhoneNo varchar, FaxNo varchar, MobileNo varchar, EmailAddress varchar) LANGUAGE sql AS
  $$ SELECT c.clientcontactid, c.clientid, concat_ws(' ', c.firstname, c.lastname), c.title, c.firstname, c.lastname,
     c.position, c.address, c.phoneno, c.faxno, c.mobileno, c.emailaddress
     FROM dbo.clientcontact c WHERE c.clientid = $1 ORDER BY c.clientcontactid $$;
CREATE FUNCTION dbo.Web_Client_ListProject_ByClientID(clientid integer) RETURNS TABLE (ProjectID integer,
  ProjectName varchar, ProjectType varchar) LANGUAGE sql AS
  $$ SELECT p.projectid, p.projectname, t.description FROM dbo.projectclient pc JOIN dbo.project p USING (projectid)
     LEFT JOIN dbo.projecttype t USING (projecttype) WHERE pc.clientid = $1 ORDER BY 2 $$;
CREATE FUNCTION dbo.Web_Project_ListContactClientContact_ByClientID(clientid integer) RETURNS TABLE
  (ClientContactID integer, ContactName text) LANGUAGE sql AS
  $$ SELECT c.clientcontactid, concat_ws(' ', c.firstname, c.lastname) FROM dbo.clientcontact c WHERE c.clientid = $1 ORDER BY 2 $$;
CREATE FUNCTION dbo.Web_Client_CheckClientIsUnique(clientid integer, clientname varchar, OUT numberofmatch integer) LANGUAGE sql AS
  $$ SELECT count(*)::integer FROM dbo.client c WHERE c.clientid IS DISTINCT FROM $1 AND lower(c.clientname) = lower($2) $$;

CREATE FUNCTION dbo.Web_Client_ProcessClientDetail(clientid integer, clientname varchar, phoneno varchar DEFAULT NULL,
  faxno varchar DEFAULT NULL, emailaddress varchar DEFAULT NULL, webaddress varchar DEFAULT NULL,
  mailingaddress integer DEFAULT NULL, billingaddress integer DEFAULT NULL, action varchar DEFAULT NULL) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.client SELECT $1, $2, $3, $4, $5, $6, $7, $8 WHERE $9 = 'Insert';
  UPDATE dbo.client c SET clientname = $2, phoneno = $3, faxno = $4, emailaddress = $5, webaddress = $6,
    mailingaddress = $7, billingaddress = $8 WHERE $9 = 'Update' AND c.clientid = $1;
  DELETE FROM dbo.clientaddress a WHERE $9 = 'Delete' AND a.clientid = $1;
  DELETE FROM dbo.clientcontact c WHERE $9 = 'Delete' AND c.clientid = $1;
  DELETE FROM dbo.projectclient c WHERE $9 = 'Delete' AND c.clientid = $1;
  DELETE FROM dbo.client c WHERE $9 = 'Delete' AND c.clientid = $1;
$$;
CREATE FUNCTION dbo.Web_Client_ProcessClientAddress(clientaddressid integer, clientid integer, addressname varchar,
  address varchar, suburb varchar, state varchar, postcode varchar, country varchar, action varchar) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.clientaddress SELECT $1, $2, $3, $4, $5, $6, $7, $8 WHERE $9 = 'Insert';
  UPDATE dbo.clientaddress a SET clientid = $2, addressname = $3, address = $4, suburb = $5, state = $6, postcode = $7,
    country = $8 WHERE $9 = 'Update' AND a.clientaddressid = $1;
  DELETE FROM dbo.clientaddress a WHERE $9 = 'Delete' AND a.clientaddressid = $1;
$$;
CREATE FUNCTION dbo.Web_Client_ProcessClientContact(clientcontactid integer, clientid integer, title varchar,
  firstname varchar, lastname varchar, "position" integer, address integer, phoneno varchar, faxno varchar,
  mobileno varchar, emailaddress varchar, action varchar) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.clientcontact SELECT $1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11 WHERE $12 = 'Insert';
  UPDATE dbo.clientcontact c SET clientid = $2, title = $3, firstname = $4, lastname = $5, position = $6, address = $7,
    phoneno = $8, faxno = $9, mobileno = $10, emailaddress = $11 WHERE $12 = 'Update' AND c.clientcontactid = $1;
  DELETE FROM dbo.clientcontact c WHERE $12 = 'Delete' AND c.clientcontactid = $1;
$$;

-- projects
CREATE FUNCTION dbo.Web_Project_GetDetail_ByProjectID(projectid integer) RETURNS SETOF dbo.project LANGUAGE sql AS
  $$ SELECT * FROM dbo.project p WHERE p.projectid = $1 $$;
CREATE FUNCTION dbo.Web_Project_GetClient_ByProjectID(projectid integer) RETURNS SETOF dbo.projectclient LANGUAGE sql AS
  $$ SELECT * FROM dbo.projectclient c WHERE c.projectid = $1 ORDER BY 1 $$;
CREATE FUNCTION dbo.Web_Project_GetArea_ByProjectID(projectid integer) RETURNS SETOF dbo.projectarea LANGUAGE sql AS
  $$ SELECT * FROM dbo.projectarea a WHERE a.projectid = $1 ORDER BY 1 $$;
CREATE FUNCTION dbo.Web_Project_GetVersion_ByProjectID(projectid integer) RETURNS SETOF dbo.projectversion LANGUAGE sql AS
  $$ SELECT * FROM dbo.projectversion v WHERE v.projectid = $1 ORDER BY 1 $$;
CREATE FUNCTION dbo.Web_Project_GetProjectContact_ByProjectID(projectid integer) RETURNS TABLE (ProjectContactID integer,
  ProjectID integer, ClientID integer, ClientContactID integer, Role integer, DateStarted timestamp, DateFinished timestamp,
  ContactName text) LANGUAGE sql AS
  $$ SELECT p.projectcontactid, p.projectid, p.clientid, p.clientcontactid, p.role, p.datestarted, p.datefinished,
     concat_ws(' ', c.firstname, c.lastname) FROM dbo.projectcontact p LEFT JOIN dbo.clientcontact c USING (clientcontactid)
     WHERE p.projectid = $1 ORDER BY 1 $$;
CREATE FUNCTION dbo.Web_Project_GetProjectUser_ByProjectID(projectid integer) RETURNS SETOF dbo.projectuser LANGUAGE sql AS
  $$ SELECT * FROM dbo.projectuser u WHERE u.projectid = $1 ORDER BY 1 $$;
CREATE FUNCTION dbo.Web_Project_ListChangeRequest_ByProjectID(projectid integer) RETURNS TABLE (ChangeRequestID integer,
  VersionID integer, Title varchar) LANGUAGE sql AS
  $$ SELECT r.changerequestid, r.versionid, r.title FROM dbo.changerequest r WHERE r.projectid = $1 ORDER BY 1 $$;
CREATE FUNCTION dbo.Web_Project_CheckProjectIsUnique(projectid integer, projectname varchar, OUT numberofmatch integer) LANGUAGE sql AS
  $$ SELECT count(*)::integer FROM dbo.project p WHERE p.projectid IS DISTINCT FROM $1 AND lower(p.projectname) = lower($2) $$;

CREATE FUNCTION dbo.Web_Project_ProcessProjectDetail(projectid integer, projectname varchar, projecttype integer DEFAULT NULL,
  description text DEFAULT NULL, action text DEFAULT NULL) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.project SELECT $1, $2, $3, $4 WHERE $5 = 'Insert';
  UPDATE dbo.project p SET projectname = $2, projecttype = $3, description = $4 WHERE $5 = 'Update' AND p.projectid = $1;
  DELETE FROM dbo.projectclient t WHERE $5 = 'Delete' AND t.projectid = $1;
  DELETE FROM dbo.projectarea t WHERE $5 = 'Delete' AND t.projectid = $1;
  DELETE FROM dbo.projectversion t WHERE $5 = 'Delete' AND t.projectid = $1;
  DELETE FROM dbo.projectcontact t WHERE $5 = 'Delete' AND t.projectid = $1;
  DELETE FROM dbo.projectuser t WHERE $5 = 'Delete' AND t.projectid = $1;
  DELETE FROM dbo.project t WHERE $5 = 'Delete' AND t.projectid = $1;
$$;
CREATE FUNCTION dbo.Web_Project_ProcessProjectCLient(projectclientid integer, projectid integer, clientid integer,
  action varchar) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.projectclient SELECT $1, $2, $3 WHERE $4 = 'Insert';
  UPDATE dbo.projectclient c SET projectid = $2, clientid = $3 WHERE $4 = 'Update' AND c.projectclientid = $1;
  DELETE FROM dbo.projectclient c WHERE $4 = 'Delete' AND c.projectclientid = $1;
$$;
CREATE FUNCTION dbo.Web_Project_ProcessProjectArea(areaid integer, projectid integer, area varchar, action varchar)
  RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.projectarea SELECT $1, $2, $3 WHERE $4 = 'Insert';
  UPDATE dbo.projectarea a SET projectid = $2, area = $3 WHERE $4 = 'Update' AND a.areaid = $1;
  DELETE FROM dbo.projectarea a WHERE $4 = 'Delete' AND a.areaid = $1;
$$;
CREATE FUNCTION dbo.Web_Project_ProcessProjectVersion(versionid integer, projectid integer, version varchar,
  versiondate timestamp DEFAULT NULL, expectedcommencement timestamp DEFAULT NULL, datecommenced timestamp DEFAULT NULL,
  expectedcompletion timestamp DEFAULT NULL, datecompleted timestamp DEFAULT NULL, internalnotes text DEFAULT NULL,
  description text DEFAULT NULL, action varchar DEFAULT NULL) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.projectversion SELECT $1, $2, $3, $4, $5, $6, $7, $8, $9, $10 WHERE $11 = 'Insert';
  UPDATE dbo.projectversion v SET projectid = $2, version = $3, expectedcommencement = $5, datecommenced = $6,
    expectedcompletion = $7, datecompleted = $8, internalnotes = $9, description = $10 WHERE $11 = 'Update' AND v.versionid = $1;
  DELETE FROM dbo.projectversion v WHERE $11 = 'Delete' AND v.versionid = $1;
$$;
CREATE FUNCTION dbo.Web_Project_ProcessProjectContact(projectcontactid integer, projectid integer, clientid integer,
  clientcontactid integer, role integer, datestarted timestamp DEFAULT NULL, datefinished timestamp DEFAULT NULL,
  action varchar DEFAULT NULL) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.projectcontact SELECT $1, $2, $3, $4, $5, $6, $7 WHERE $8 = 'Insert';
  UPDATE dbo.projectcontact c SET projectid = $2, clientid = $3, clientcontactid = $4, role = $5, datestarted = $6,
    datefinished = $7 WHERE $8 = 'Update' AND c.projectcontactid = $1;
  DELETE FROM dbo.projectcontact c WHERE $8 = 'Delete' AND c.projectcontactid = $1;
$$;
CREATE FUNCTION dbo.Web_Project_ProcessProjectUser(projectuserid integer, projectid integer, clientcontactid integer,
  datestarted timestamp DEFAULT NULL, datefinished timestamp DEFAULT NULL, visibletoclient boolean DEFAULT false,
  role integer DEFAULT NULL, action varchar DEFAULT NULL) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.projectuser SELECT $1, $2, $3, $4, $5, $6, $7 WHERE $8 = 'Insert';
  UPDATE dbo.projectuser u SET projectid = $2, clientcontactid = $3, datestarted = $4, datefinished = $5,
    visibletoclient = $6, role = $7 WHERE $8 = 'Update' AND u.projectuserid = $1;
  DELETE FROM dbo.projectuser u WHERE $8 = 'Delete' AND u.projectuserid = $1;
$$;

-- project types and their environment variables
CREATE FUNCTION dbo.Web_Process_ProjectType(projecttype integer, description varchar, action varchar) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.projecttype SELECT $1, $2 WHERE $3 = 'Insert';
  UPDATE dbo.projecttype t SET description = $2 WHERE $3 = 'Update' AND t.projecttype = $1;
  DELETE FROM dbo.projecttypeenvvar t WHERE $3 = 'Delete' AND t.projecttype = $1;
  DELETE FROM dbo.projecttype t WHERE $3 = 'Delete' AND t.projecttype = $1;
$$;
CREATE FUNCTION dbo.Web_Process_ProjectEnvVar(projecttype integer, oldenvironmentid integer, environmentvarid integer,
  action varchar) RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.projecttypeenvvar SELECT $1, $3 WHERE $4 = 'Insert';
  UPDATE dbo.projecttypeenvvar t SET environmentvarid = $3 WHERE $4 = 'Update' AND t.projecttype = $1 AND t.environmentvarid = $2;
  DELETE FROM dbo.projecttypeenvvar t WHERE $4 = 'Delete' AND t.projecttype = $1 AND t.environmentvarid = $2;
$$;

-- a project's lists for the request form
CREATE FUNCTION dbo.Web_ChangeRequest_GetEnvironmentVar_ByProjectID(projectid integer) RETURNS SETOF dbo.environmentvar LANGUAGE sql AS
  $$ SELECT e.* FROM dbo.project p JOIN dbo.projecttypeenvvar t USING (projecttype) JOIN dbo.environmentvar e USING (environmentvarid)
     WHERE p.projectid = $1 ORDER BY 1 $$;
CREATE FUNCTION dbo.Web_ChangeRequest_GetVersion_ByProjectID(projectid integer) RETURNS TABLE (VersionID integer, Version varchar) LANGUAGE sql AS
  $$ SELECT v.versionid, v.version FROM dbo.projectversion v WHERE v.projectid = $1 ORDER BY 1 $$;
CREATE FUNCTION dbo.Web_ChangeRequest_GetArea_ByProjectID(projectid integer) RETURNS TABLE (AreaID integer, Area varchar) LANGUAGE sql AS
  $$ SELECT a.areaid, a.area FROM dbo.projectarea a WHERE a.projectid = $1 ORDER BY 2 $$;
-- project users and project contacts
CREATE FUNCTION dbo.Web_ChangeRequest_GetAissgnTo_ByProjectID(projectid integer) RETURNS TABLE (ClientContactID integer,
  ContactName text) LANGUAGE sql AS
  $$ SELECT c.clientcontactid, concat_ws(' ', c.firstname, c.lastname) FROM dbo.clientcontact c WHERE c.clientcontactid IN
     (SELECT u.clientcontactid FROM dbo.projectuser u WHERE u.projectid = $1
      UNION SELECT p.clientcontactid FROM dbo.projectcontact p WHERE p.projectid = $1) ORDER BY 2 $$;
