-- documents: uploads kept as temp documents, attached documents and their links; searches

CREATE TABLE dbo.tempdocument (
  tempdocumentid serial PRIMARY KEY,
  ipaddress varchar(50),
  contenttype varchar(70),
  filename varchar(70),
  filesize integer,
  document bytea,
  datecreated timestamp DEFAULT localtimestamp
);

CREATE TABLE dbo.document (
  documentid integer PRIMARY KEY,
  projectid integer,
  versionid integer,
  changerequestid integer,
  contenttype varchar(70),
  filename varchar(70),
  filesize integer,
  document bytea,
  description text,
  attachedby integer,
  dateattached timestamp
);

CREATE FUNCTION dbo.Web_AddTempDocument(ipaddress varchar, contenttype varchar, filename varchar,
  filesize integer, document bytea, OUT id integer) LANGUAGE sql AS $$
  INSERT INTO dbo.tempdocument (ipaddress, contenttype, filename, filesize, document)
  VALUES ($1, $2, $3, $4, $5) RETURNING tempdocumentid;
$$;

CREATE FUNCTION dbo.GetTempDocument(fileid bigint, filename varchar) RETURNS SETOF dbo.tempdocument
LANGUAGE plpgsql AS $$
BEGIN
  RETURN QUERY SELECT * FROM dbo.tempdocument t WHERE t.tempdocumentid = $1 AND t.filename = $2;
  IF NOT FOUND THEN RAISE EXCEPTION 'file does not exist'; END IF;
END $$;

CREATE FUNCTION dbo.GetDocument(fileid bigint, filename varchar) RETURNS SETOF dbo.document
LANGUAGE plpgsql AS $$
BEGIN
  RETURN QUERY SELECT * FROM dbo.document d WHERE d.documentid = $1 AND d.filename = $2;
  IF NOT FOUND THEN RAISE EXCEPTION 'file does not exist'; END IF;
END $$;

CREATE FUNCTION dbo.Document_ClearTempDocument_ByTempDocumentID(tempdocumentid integer) RETURNS void
LANGUAGE sql AS $$ DELETE FROM dbo.tempdocument t WHERE t.tempdocumentid = $1; $$;

-- Insert moves the temp document into dbo.document; Update sets links and description; Delete removes
CREATE FUNCTION dbo.document_process(action varchar, documentid integer, tempdocumentid integer,
  projectid integer, versionid integer, changerequestid integer, description text, userid integer)
RETURNS void LANGUAGE sql AS $$
  INSERT INTO dbo.document SELECT $2, $4, $5, $6, t.contenttype, t.filename, t.filesize, t.document, $7, $8,
    localtimestamp FROM dbo.tempdocument t WHERE $1 = 'Insert' AND t.tempdocumentid = $3;
  DELETE FROM dbo.tempdocument t WHERE $1 = 'Insert' AND t.tempdocumentid = $3;
  UPDATE dbo.document d SET projectid = $4, versionid = $5, changerequestid = $6, description = $7
    WHERE $1 = 'Update' AND d.documentid = $2;
  DELETE FROM dbo.document d WHERE $1 = 'Delete' AND d.documentid = $2;
$$;

CREATE FUNCTION dbo.Web_Project_ProcessProjectDocument(projectid integer, documentid integer,
  tempdocumentid integer, versionid integer, changerequestid integer, description text, userid integer,
  action varchar) RETURNS void LANGUAGE sql AS $$ SELECT dbo.document_process($8, $2, $3, $1, $4, $5, $6, $7); $$;

CREATE FUNCTION dbo.Web_ChangeRequest_Process_Document(changerequestid integer, documentid integer,
  tempdocumentid integer, projectid integer, versionid integer, description text, userid integer,
  action varchar) RETURNS void LANGUAGE sql AS $$ SELECT dbo.document_process($8, $2, $3, $4, $5, $1, $6, $7); $$;

CREATE TYPE dbo.documentrow AS (documentid integer, projectid integer, versionid integer,
  changerequestid integer, filename varchar, description text, attachedby varchar, dateattached timestamp);

CREATE FUNCTION dbo.document_list(projectid integer, changerequestid integer) RETURNS SETOF dbo.documentrow
LANGUAGE sql AS $$
  SELECT d.documentid, d.projectid, d.versionid, d.changerequestid, d.filename, d.description,
    u.username::varchar, d.dateattached
  FROM dbo.document d LEFT JOIN dbo.users u ON u.userid = d.attachedby
  WHERE d.projectid = $1 OR d.changerequestid = $2 ORDER BY d.documentid;
$$;

CREATE FUNCTION dbo.Web_Project_GetDocument_ByProjectID(projectid integer) RETURNS SETOF dbo.documentrow
LANGUAGE sql AS $$ SELECT * FROM dbo.document_list($1, NULL); $$;

CREATE FUNCTION dbo.Web_ChangeRequest_GetDocument_ByChangeRequestID(changerequestid integer)
RETURNS SETOF dbo.documentrow LANGUAGE sql AS $$ SELECT * FROM dbo.document_list(NULL, $1); $$;

-- searches: SelectedString holds a line per column (column TAB - TAB header TAB -), lines joined by CR LF
CREATE TABLE dbo.search (
  searchid integer PRIMARY KEY,
  searchname varchar(50),
  selectedstring text,
  procname varchar(128),
  fieldtype varchar(20)
);

CREATE FUNCTION dbo.sa_GetSearchField_BySearchID(searchid integer) RETURNS SETOF dbo.search
LANGUAGE sql AS $$ SELECT * FROM dbo.search s WHERE s.searchid = $1; $$;

CREATE TYPE dbo.searchrow AS (changerequestid integer, title varchar, datecreated timestamp);

-- SearchCondition: 1 equals, 2 begins with / from, 3 contains / up to, 4 between SearchValue and SearchValue2
CREATE FUNCTION dbo.Search_ChangeRequest_ByTitle(searchcondition smallint, searchvalue varchar,
  searchvalue2 varchar DEFAULT NULL) RETURNS SETOF dbo.searchrow LANGUAGE sql AS $$
  SELECT c.changerequestid, c.title, c.datecreated FROM dbo.changerequest c
  WHERE CASE $1 WHEN 1 THEN lower(c.title) = lower($2) WHEN 2 THEN c.title ILIKE $2 || '%'
    WHEN 3 THEN c.title ILIKE '%' || $2 || '%' WHEN 4 THEN lower(c.title) BETWEEN lower($2) AND lower($3) END
  ORDER BY c.title, c.changerequestid;
$$;

CREATE FUNCTION dbo.Search_ChangeRequest_ByID(searchcondition smallint, searchvalue integer,
  searchvalue2 integer DEFAULT NULL) RETURNS SETOF dbo.searchrow LANGUAGE sql AS $$
  SELECT c.changerequestid, c.title, c.datecreated FROM dbo.changerequest c
  WHERE CASE $1 WHEN 1 THEN c.changerequestid = $2 WHEN 2 THEN c.changerequestid >= $2
    WHEN 3 THEN c.changerequestid <= $2 WHEN 4 THEN c.changerequestid BETWEEN $2 AND $3 END
  ORDER BY c.changerequestid;
$$;

-- a date matches its whole day
CREATE FUNCTION dbo.Search_ChangeRequest_ByDateCreated(searchcondition smallint, searchvalue timestamp,
  searchvalue2 timestamp DEFAULT NULL) RETURNS SETOF dbo.searchrow LANGUAGE sql AS $$
  SELECT c.changerequestid, c.title, c.datecreated FROM dbo.changerequest c
  WHERE CASE $1 WHEN 1 THEN c.datecreated >= $2 AND c.datecreated < $2 + interval '1 day'
    WHEN 2 THEN c.datecreated >= $2 WHEN 3 THEN c.datecreated < $2 + interval '1 day'
    WHEN 4 THEN c.datecreated >= $2 AND c.datecreated < $3 + interval '1 day' END
  ORDER BY c.datecreated, c.changerequestid;
$$;

INSERT INTO dbo.search VALUES
  (1, 'Change request title', E'ChangeRequestID\t-\tID\t-\r\nTitle\t-\tTitle\t-\r\nDateCreated\t-\tDate created\t-',
   'Search_ChangeRequest_ByTitle', 'string'),
  (2, 'Change request ID', E'ChangeRequestID\t-\tID\t-\r\nTitle\t-\tTitle\t-\r\nDateCreated\t-\tDate created\t-',
   'Search_ChangeRequest_ByID', 'number'),
  (3, 'Change request date created', E'ChangeRequestID\t-\tID\t-\r\nTitle\t-\tTitle\t-\r\nDateCreated\t-\tDate created\t-',
   'Search_ChangeRequest_ByDateCreated', 'datetime');
