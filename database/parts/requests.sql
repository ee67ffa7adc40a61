-- requests: change requests, workflow events, project tree
CREATE TABLE dbo.changerequest (changerequestid integer PRIMARY KEY, title varchar(100), requesttypeid integer,
  projectid integer, versionid integer, areaid integer, priorityid integer, frequencyid integer, assignedto integer,
  eventid integer, submittedatversionid integer, statusid integer, datecreated timestamp DEFAULT now(), createdby integer);
CREATE TABLE dbo.status (statusid integer PRIMARY KEY, status varchar(30));
CREATE TABLE dbo.responseby (responsebyid integer PRIMARY KEY, responseby varchar(30));
CREATE TABLE dbo.emailtemplate (emailtemplateid integer PRIMARY KEY, name varchar(50), subject varchar(100), body text);
CREATE TABLE dbo.role (roleid integer PRIMARY KEY, role varchar(30), type varchar(10));
CREATE TABLE dbo.requesttype (requesttypeid integer PRIMARY KEY, requesttype varchar(30), lueventid integer);
CREATE TABLE dbo.luevent (lueventid integer PRIMARY KEY, event varchar(30), initialstatusid integer, initiallueventdetailid integer);
CREATE TABLE dbo.lueventdetail (lueventdetailid integer PRIMARY KEY, lueventid integer, eventdetail varchar(100),
  timelimitdays smallint, defaultoutcomeid integer, responsebyid integer, descriptionrequired boolean, mustprocessevent boolean);
CREATE TABLE dbo.lueventdetailoutcome (lueventdetailoutcomeid integer PRIMARY KEY, lueventdetailid integer,
  outcome varchar(30), nextlueventdetailid integer, resultstatusid integer);
CREATE TABLE dbo.eventoutcomenotify (eventoutcomenotifyid integer PRIMARY KEY, eventoutcomeid integer,
  contactuser smallint, roleid integer, emailtemplateid integer);
-- a request's run through its workflow, and its steps (open, then processed = history)
CREATE TABLE dbo.event (eventid serial PRIMARY KEY, lueventid integer, statusid integer);
CREATE TABLE dbo.eventdetail (eventdetailid serial PRIMARY KEY, eventid integer, lueventdetailid integer,
  caption varchar(100), lueventdetailoutcomeid integer, outcomecaption varchar(30), description text, internalnotes text,
  outcomebyuserid integer, process boolean DEFAULT false, dateofevent timestamp);
CREATE TABLE dbo.changerequestenvironmentvar (changerequestid integer, environmentvarid integer, value varchar(100),
  PRIMARY KEY (changerequestid, environmentvarid));

INSERT INTO dbo.status VALUES (1, 'New'), (2, 'Open'), (3, 'In Progress'), (4, 'Resolved'), (5, 'Closed'), (6, 'Rejected');
INSERT INTO dbo.responseby VALUES (1, 'Assigned Contact'), (2, 'Submitter'), (3, 'Project User');
INSERT INTO dbo.emailtemplate VALUES (1, 'Status Changed', 'Request status changed', 'The status of a request has changed.'),
  (2, 'Action Required', 'Request needs your action', 'A request waits for your response.');
INSERT INTO dbo.role VALUES (1, 'Project Manager', 'User'), (2, 'Developer', 'User'), (3, 'Tester', 'User'),
  (4, 'Client Contact', 'Contact'), (5, 'Sponsor', 'Contact');
INSERT INTO dbo.luevent VALUES (1, 'Standard', 1, 1);
INSERT INTO dbo.lueventdetail VALUES (1, 1, 'Review', 2, 1, 3, false, true), (2, 1, 'Resolve', 5, 3, 1, true, true);
INSERT INTO dbo.lueventdetailoutcome VALUES (1, 1, 'Accept', 2, 3), (2, 1, 'Reject', 0, 6), (3, 2, 'Done', 0, 4);
INSERT INTO dbo.eventoutcomenotify VALUES (1, 3, 1, 1, 1);
INSERT INTO dbo.requesttype VALUES (1, 'Change', 1);
INSERT INTO dbo.nextid VALUES ('LUEventID', 1), ('LUEventDetailID', 2), ('LUEventDetailOutcomeID', 3), ('EventOutcomeNotifyID', 1);

-- workflow maintenance
CREATE FUNCTION dbo.Web_Event_ListStatus_All() RETURNS SETOF dbo.status LANGUAGE sql AS
  $$ SELECT * FROM dbo.status ORDER BY statusid $$;
CREATE FUNCTION dbo.Web_Event_ListResponseBy_All() RETURNS SETOF dbo.responseby LANGUAGE sql AS
  $$ SELECT * FROM dbo.responseby ORDER BY responsebyid $$;
CREATE FUNCTION dbo.EventAdmin_ListRole_All() RETURNS SETOF dbo.role LANGUAGE sql AS
  $$ SELECT * FROM dbo.role ORDER BY type, role $$;
CREATE FUNCTION dbo.LU_EmailTemplate_All() RETURNS TABLE (EmailTemplateID integer, Name varchar) LANGUAGE sql AS
  $$ SELECT emailtemplateid, name FROM dbo.emailtemplate ORDER BY name $$;

CREATE FUNCTION dbo.Web_Event_GetEvent_ByLUEventID(LUEventID integer) RETURNS SETOF dbo.luevent LANGUAGE sql AS
  $$ SELECT * FROM dbo.luevent WHERE lueventid = $1 $$;
CREATE FUNCTION dbo.Web_Event_GetLUEventDetail_ByLUEventID(LUEventID integer) RETURNS SETOF dbo.lueventdetail LANGUAGE sql AS
  $$ SELECT * FROM dbo.lueventdetail WHERE lueventid = $1 ORDER BY lueventdetailid $$;
CREATE FUNCTION dbo.Web_Event_GetLUEventOutcome_ByLUEventID(LUEventID integer) RETURNS SETOF dbo.lueventdetailoutcome LANGUAGE sql AS
  $$ SELECT o.* FROM dbo.lueventdetailoutcome o JOIN dbo.lueventdetail d USING (lueventdetailid)
     WHERE d.lueventid = $1 ORDER BY o.lueventdetailoutcomeid $$;
CREATE FUNCTION dbo.Web_Event_GetLUEventNotify_ByLUEventID(LUEventID integer) RETURNS SETOF dbo.eventoutcomenotify LANGUAGE sql AS
  $$ SELECT n.* FROM dbo.eventoutcomenotify n
     JOIN dbo.lueventdetailoutcome o ON o.lueventdetailoutcomeid = n.eventoutcomeid
     JOIN dbo.lueventdetail d USING (lueventdetailid) WHERE d.lueventid = $1 ORDER BY n.eventoutcomenotifyid $$;

CREATE FUNCTION dbo.Web_Event_CheckEventIsUnique(LUEventID integer, Event varchar, OUT NumberOfMatch integer) LANGUAGE sql AS
  $$ SELECT count(*)::integer FROM dbo.luevent WHERE lueventid <> $1 AND lower(event) = lower($2) $$;

CREATE FUNCTION dbo.Web_Process_Event(LUEventID integer, Event varchar, InitialStatusID integer,
  InitialLUEventDetailID integer, Action varchar) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
  IF Action = 'Insert' THEN
    INSERT INTO dbo.luevent VALUES (LUEventID, Event, InitialStatusID, InitialLUEventDetailID);
  ELSIF Action = 'Update' THEN
    UPDATE dbo.luevent l SET event = $2, initialstatusid = $3, initiallueventdetailid = $4 WHERE l.lueventid = $1;
  ELSIF Action = 'Delete' THEN
    DELETE FROM dbo.luevent l WHERE l.lueventid = $1;
  END IF;
END $$;

CREATE FUNCTION dbo.Web_Process_EventDetail(LUEventDetailID integer, LUEventID integer, EventDetail varchar,
  TimeLimitDays smallint, DefaultOutcomeID smallint, ResponseByID integer, DescriptionRequired boolean,
  MustProcess boolean, Action varchar) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
  IF Action = 'Insert' THEN
    INSERT INTO dbo.lueventdetail VALUES ($1, $2, $3, $4, $5, $6, $7, $8);
  ELSIF Action = 'Update' THEN
    UPDATE dbo.lueventdetail d SET lueventid = $2, eventdetail = $3, timelimitdays = $4, defaultoutcomeid = $5,
      responsebyid = $6, descriptionrequired = $7, mustprocessevent = $8 WHERE d.lueventdetailid = $1;
  ELSIF Action = 'Delete' THEN
    DELETE FROM dbo.lueventdetail d WHERE d.lueventdetailid = $1;
  END IF;
END $$;

CREATE FUNCTION dbo.Web_Process_EventOutcome(LUEventDetailOutcomeID integer, LUEventDetailID integer, Outcome varchar,
  NextLUEventDetailID integer, ResultStatusID integer, Action varchar) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
  IF Action = 'Insert' THEN
    INSERT INTO dbo.lueventdetailoutcome VALUES ($1, $2, $3, $4, $5);
  ELSIF Action = 'Update' THEN
    UPDATE dbo.lueventdetailoutcome o SET lueventdetailid = $2, outcome = $3, nextlueventdetailid = $4,
      resultstatusid = $5 WHERE o.lueventdetailoutcomeid = $1;
  ELSIF Action = 'Delete' THEN
    DELETE FROM dbo.lueventdetailoutcome o WHERE o.lueventdetailoutcomeid = $1;
  END IF;
END $$;

CREATE FUNCTION dbo.Web_Process_EventNotification(EventOutcomeNotifyID integer, EventOutcomeID integer,
  ContactUser smallint, RoleID integer, EmailTemplateID integer, Action varchar) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
  IF Action = 'Insert' THEN
    INSERT INTO dbo.eventoutcomenotify VALUES ($1, $2, $3, $4, $5);
  ELSIF Action = 'Update' THEN
    UPDATE dbo.eventoutcomenotify n SET eventoutcomeid = $2, contactuser = $3, roleid = $4, emailtemplateid = $5
      WHERE n.eventoutcomenotifyid = $1;
  ELSIF Action = 'Delete' THEN
    DELETE FROM dbo.eventoutcomenotify n WHERE n.eventoutcomenotifyid = $1;
  END IF;
END $$;

-- request type and outcomes for the request form
CREATE FUNCTION dbo.Web_ChangeRequest_GetInitialEvent_ByRequestTypeID(RequestTypeID integer)
  RETURNS TABLE (LUEventID integer, Event varchar, InitialStatusID integer, Status varchar, InitialLUEventDetailID integer,
  EventDetail varchar, DefaultOutcomeID integer, DescriptionRequired boolean, MustProcessEvent boolean) LANGUAGE sql AS
  $$ SELECT l.lueventid, l.event, l.initialstatusid, s.status, l.initiallueventdetailid, d.eventdetail,
       d.defaultoutcomeid, d.descriptionrequired, d.mustprocessevent
     FROM dbo.requesttype t JOIN dbo.luevent l ON l.lueventid = t.lueventid
     LEFT JOIN dbo.status s ON s.statusid = l.initialstatusid
     LEFT JOIN dbo.lueventdetail d ON d.lueventdetailid = l.initiallueventdetailid WHERE t.requesttypeid = $1 $$;
CREATE FUNCTION dbo.Web_ChangeRequest_ListOutcome_ByLUEventDetailID(LUEventDetailID integer)
  RETURNS TABLE (LUEventDetailOutcomeID integer, Outcome varchar) LANGUAGE sql AS
  $$ SELECT lueventdetailoutcomeid, outcome FROM dbo.lueventdetailoutcome WHERE lueventdetailid = $1
     ORDER BY lueventdetailoutcomeid $$;

-- change requests
CREATE FUNCTION dbo.Web_ChangeRequest_CheckTitleIsUnique(ChangeRequestID integer, Title varchar, OUT NumberOfMatch bigint)
  LANGUAGE sql AS
  $$ SELECT count(*) FROM dbo.changerequest WHERE changerequestid IS DISTINCT FROM $1 AND lower(title) = lower($2) $$;

CREATE FUNCTION dbo.Web_ChangeRequest_Process_Event(EventDetailID integer, EventDetailCaption varchar,
  LUEventDetailOutcomeID integer, OutcomeCaption varchar, Description text, InternalNotes text, OutcomeByUserID integer,
  Process boolean, LUEventID integer, InitialStatusID integer, Action varchar, OUT EventID integer) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE e integer; d integer := $1; o dbo.lueventdetailoutcome;
BEGIN
  IF $11 = 'Insert' THEN
    INSERT INTO dbo.event (lueventid, statusid) VALUES ($9, $10) RETURNING eventid INTO e;
    INSERT INTO dbo.eventdetail (eventid, lueventdetailid, caption, description, internalnotes)
      SELECT e, l.initiallueventdetailid, coalesce(s.eventdetail, $2), $5, $6 FROM dbo.luevent l
      LEFT JOIN dbo.lueventdetail s ON s.lueventdetailid = l.initiallueventdetailid WHERE l.lueventid = $9
      RETURNING eventdetailid INTO d;
  ELSIF $11 = 'Update' THEN
    UPDATE dbo.eventdetail SET description = $5, internalnotes = $6 WHERE eventdetailid = d AND NOT process
      RETURNING eventid INTO e;
  END IF;
  IF $8 THEN
    SELECT o1.* INTO o FROM dbo.lueventdetailoutcome o1 JOIN dbo.eventdetail x ON x.lueventdetailid = o1.lueventdetailid
      WHERE o1.lueventdetailoutcomeid = $3 AND x.eventdetailid = d AND NOT x.process;
    IF FOUND THEN
      UPDATE dbo.eventdetail SET lueventdetailoutcomeid = $3, outcomecaption = o.outcome, outcomebyuserid = $7,
        process = true, dateofevent = now() WHERE eventdetailid = d;
      UPDATE dbo.event SET statusid = o.resultstatusid WHERE eventid = e;
      UPDATE dbo.changerequest SET statusid = o.resultstatusid WHERE eventid = e;
      INSERT INTO dbo.eventdetail (eventid, lueventdetailid, caption)
        SELECT e, lueventdetailid, eventdetail FROM dbo.lueventdetail WHERE lueventdetailid = o.nextlueventdetailid;
    END IF;
  END IF;
  EventID := e;
END $$;

CREATE FUNCTION dbo.Web_ChangeRequest_Process_Detail(ChangeRequestID integer, Title varchar, RequestTypeID integer,
  ProjectID integer, VersionID integer, AreaID integer, PriorityID integer, FrequencyID integer, AssignedTo integer,
  EventID integer, SubmittedAtVersionID integer, Action varchar) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  IF $12 = 'Insert' THEN
    INSERT INTO dbo.changerequest (changerequestid, title, requesttypeid, projectid, versionid, areaid, priorityid,
      frequencyid, assignedto, eventid, submittedatversionid, statusid, createdby)
      VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, (SELECT statusid FROM dbo.event WHERE eventid = $10),
      (SELECT userid FROM dbo.session WHERE spid = pg_backend_pid() ORDER BY logintime DESC LIMIT 1));
  ELSIF $12 = 'Update' THEN
    UPDATE dbo.changerequest c SET title = $2, requesttypeid = $3, projectid = $4, versionid = $5, areaid = $6,
      priorityid = $7, frequencyid = $8, assignedto = $9, eventid = coalesce($10, c.eventid),
      statusid = coalesce((SELECT statusid FROM dbo.event WHERE eventid = $10), c.statusid) WHERE c.changerequestid = $1;
  ELSIF $12 = 'Delete' THEN
    DELETE FROM dbo.changerequest WHERE changerequestid = $1;
  END IF;
END $$;

CREATE FUNCTION dbo.Web_ChangeRequest_Process_EnvironmentVar(EnvironmentVarID integer, ChangeRequestID integer,
  Value varchar, Action varchar) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  IF $4 = 'Insert' THEN
    INSERT INTO dbo.changerequestenvironmentvar VALUES ($2, $1, $3)
      ON CONFLICT (changerequestid, environmentvarid) DO UPDATE SET value = $3;
  ELSIF $4 = 'Update' THEN
    UPDATE dbo.changerequestenvironmentvar SET value = $3 WHERE changerequestid = $2 AND environmentvarid = $1;
  ELSIF $4 = 'Delete' THEN
    DELETE FROM dbo.changerequestenvironmentvar WHERE changerequestid = $2 AND environmentvarid = $1;
  END IF;
END $$;

CREATE FUNCTION dbo.Web_ChangeRequest_Process_EventHistory(EventDetailID integer, Description text, InternalNotes text,
  Caption varchar, Action varchar) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  IF $5 = 'Update' THEN
    UPDATE dbo.eventdetail SET description = $2, internalnotes = $3, caption = $4 WHERE eventdetailid = $1 AND process;
  ELSIF $5 = 'Delete' THEN
    DELETE FROM dbo.eventdetail WHERE eventdetailid = $1 AND process;
  END IF;
END $$;

CREATE FUNCTION dbo.Web_ChangeRequest_GetDetails_ByRequestID(ChangeRequestID integer) RETURNS TABLE (Title varchar,
  RequestTypeID integer, ProjectID integer, VersionID integer, AreaID integer, PriorityID integer,
  FrequencyID integer, AssignedTo integer, EventID integer, SubmittedAtVersion varchar, StatusID integer, Status varchar)
  LANGUAGE sql AS
  $$ SELECT c.title, c.requesttypeid, c.projectid, c.versionid, c.areaid, c.priorityid, c.frequencyid,
       c.assignedto, c.eventid, v.version::varchar, c.statusid, s.status FROM dbo.changerequest c
     LEFT JOIN dbo.projectversion v ON v.versionid = c.submittedatversionid LEFT JOIN dbo.status s ON s.statusid = c.statusid
     WHERE c.changerequestid = $1 $$;

CREATE TYPE dbo.crenvironmentvar AS (EnvironmentVarID integer, ChangeRequestID integer, VariableName varchar, Value varchar);
CREATE FUNCTION dbo.Web_ChangeRequest_GetEnvironmentVar_ByChangeRequestID(ChangeRequestID integer)
  RETURNS SETOF dbo.crenvironmentvar LANGUAGE sql AS
  $$ SELECT e.environmentvarid, e.changerequestid, p.variablename::varchar, e.value FROM dbo.changerequestenvironmentvar e
     LEFT JOIN dbo.environmentvar p ON p.environmentvarid = e.environmentvarid
     WHERE e.changerequestid = $1 ORDER BY e.environmentvarid $$;

CREATE FUNCTION dbo.Web_ChangeRequest_GetCurrentEvent_ByChangeRequestID(ChangeRequestID integer)
  RETURNS TABLE (EventDetailID integer, LUEventDetailID integer, EventDetailCaption varchar, LUEventDetailOutcomeID integer,
  Description text, InternalNotes text, OutcomeByUserID integer, Process boolean, DescriptionRequired boolean,
  MustProcessEvent boolean) LANGUAGE sql AS
  $$ SELECT x.eventdetailid, x.lueventdetailid, x.caption, coalesce(x.lueventdetailoutcomeid, d.defaultoutcomeid),
       x.description, x.internalnotes, x.outcomebyuserid, x.process, d.descriptionrequired, d.mustprocessevent
     FROM dbo.changerequest c JOIN dbo.eventdetail x ON x.eventid = c.eventid AND NOT x.process
     LEFT JOIN dbo.lueventdetail d ON d.lueventdetailid = x.lueventdetailid WHERE c.changerequestid = $1 $$;

CREATE FUNCTION dbo.ChangeRequest_ListEventHistory(ChangeRequestID integer) RETURNS TABLE (EventDetailID integer,
  Description text, InternalNotes text, Caption varchar, ParentID integer, ProcessBy varchar, DateOfEvent timestamp)
  LANGUAGE sql AS
  $$ SELECT x.eventdetailid, x.description, x.internalnotes, x.caption, x.eventid, u.username::varchar, x.dateofevent
     FROM dbo.changerequest c JOIN dbo.eventdetail x ON x.eventid = c.eventid AND x.process
     LEFT JOIN dbo.users u ON u.userid = x.outcomebyuserid WHERE c.changerequestid = $1
     ORDER BY x.dateofevent, x.eventdetailid $$;

-- project tree: the user's next visible level, then the distinct items among the matching requests
CREATE FUNCTION dbo.ProjectTree_GetNextNode(CurrentNode smallint, UserID integer, OUT NextNode smallint) LANGUAGE sql AS
  $$ SELECT coalesce((SELECT n.nodeid FROM dbo.nodelevel n WHERE n.userid = $2 AND n.visible AND n.level >
       coalesce((SELECT c.level FROM dbo.nodelevel c WHERE c.userid = $2 AND c.nodeid = $1 AND $1 > 1), 0)
       ORDER BY n.level LIMIT 1), 6)::smallint $$;

CREATE FUNCTION dbo.ProjectTree_Match(p integer, v integer, a integer, t integer, s integer) RETURNS SETOF dbo.changerequest
  LANGUAGE sql AS
  $$ SELECT * FROM dbo.changerequest WHERE ($1 IS NULL OR projectid = $1) AND ($2 IS NULL OR versionid = $2)
     AND ($3 IS NULL OR areaid = $3) AND ($4 IS NULL OR requesttypeid = $4) AND ($5 IS NULL OR statusid = $5) $$;
CREATE FUNCTION dbo.ProjectTree_ListVersion(ProjectID integer, AreaID integer DEFAULT NULL, RequestTypeID integer DEFAULT NULL,
  StatusID integer DEFAULT NULL, UserID integer DEFAULT NULL) RETURNS TABLE (VersionID integer, Version varchar) LANGUAGE sql AS
  $$ SELECT DISTINCT v.versionid, v.version::varchar FROM dbo.ProjectTree_Match($1, NULL, $2, $3, $4) c
     JOIN dbo.projectversion v ON v.versionid = c.versionid ORDER BY 2 $$;
CREATE FUNCTION dbo.ProjectTree_ListArea(ProjectID integer, VersionID integer DEFAULT NULL, RequestTypeID integer DEFAULT NULL,
  StatusID integer DEFAULT NULL, UserID integer DEFAULT NULL) RETURNS TABLE (AreaID integer, Area varchar) LANGUAGE sql AS
  $$ SELECT DISTINCT a.areaid, a.area::varchar FROM dbo.ProjectTree_Match($1, $2, NULL, $3, $4) c
     JOIN dbo.projectarea a ON a.areaid = c.areaid ORDER BY 2 $$;
CREATE FUNCTION dbo.ProjectTree_ListRequestType(ProjectID integer, VersionID integer DEFAULT NULL, AreaID integer DEFAULT NULL,
  StatusID integer DEFAULT NULL, UserID integer DEFAULT NULL) RETURNS TABLE (RequestTypeID integer, RequestType varchar)
  LANGUAGE sql AS
  $$ SELECT DISTINCT t.requesttypeid, t.requesttype FROM dbo.ProjectTree_Match($1, $2, $3, NULL, $4) c
     JOIN dbo.requesttype t ON t.requesttypeid = c.requesttypeid ORDER BY 2 $$;
CREATE FUNCTION dbo.ProjectTree_ListStatus(ProjectID integer, VersionID integer DEFAULT NULL, AreaID integer DEFAULT NULL,
  RequestTypeID integer DEFAULT NULL, UserID integer DEFAULT NULL) RETURNS TABLE (StatusID integer, Status varchar)
  LANGUAGE sql AS
  $$ SELECT DISTINCT s.statusid, s.status FROM dbo.ProjectTree_Match($1, $2, $3, $4, NULL) c
     JOIN dbo.status s ON s.statusid = c.statusid ORDER BY 1 $$;
CREATE FUNCTION dbo.ProjectTree_ListChangeRequest(ProjectID integer, VersionID integer DEFAULT NULL, AreaID integer DEFAULT NULL,
  RequestTypeID integer DEFAULT NULL, StatusID integer DEFAULT NULL, UserID integer DEFAULT NULL)
  RETURNS TABLE (ChangeRequestID integer, Title varchar) LANGUAGE sql AS
  $$ SELECT changerequestid, title FROM dbo.ProjectTree_Match($1, $2, $3, $4, $5) ORDER BY changerequestid $$;
