-- ElroRix: the tables and columns the service reads and writes, as plain MariaDB DDL.
--
-- The service talks T-SQL to SQL Server through OLE DB; here stubs/OleDb hands that SQL to
-- MariaDB. Only what the service's SQL and its readers name is here (non-Oracle branches of
-- ElroRix/src); the web application's other tables and columns are left out.
--
-- Needs: MariaDB 10.10 or later (utf8mb4_uca1400_as_ci, the nearest to SQL Server's
-- Latin1_General_CI_AS), a server initialised with lower_case_table_names=1 (the code writes
-- hm_contacts, hm_users, hm_ticketstatus as well as the names below), and an empty database
-- selected as the current one.
--
-- Conventions:
--  * Flags are INT, never BIT/TINYINT(1): the code compares them with 1, CInt()s them and
--    Integer.TryParse()s their text.
--  * AUTO_INCREMENT only where the service inserts a row and reads its ID back (MAX(ID) or a
--    lookup by name). Rows the service inserts into link tables carry no key column.
--  * Defaults only where the service inserts without the column and later relies on its value.
--  * Unqualified column names in the service's joins must stay unique; do not add e.g. an
--    Active column to hm_Users or hm_Categories, or EscalationLevel to hm_TicketRequiredAction.

SET NAMES utf8mb4;
ALTER DATABASE CHARACTER SET utf8mb4 COLLATE utf8mb4_uca1400_as_ci;

-- ------------------------------------------------------------------ tickets

CREATE TABLE hm_Ticket (
  ID                      INT NOT NULL AUTO_INCREMENT,  -- read back as MAX(ID) after the insert
  ContactID               INT NULL,
  TicketDesireDate        DATETIME NULL,
  TicketDesireUpdateDate  DATETIME NULL,
  OnHold                  DATETIME NULL,
  TicketDescr             VARCHAR(500) NULL,            -- the code cuts subjects to 490
  TicketPrioID            INT NULL,
  TicketStatusID          INT NULL,
  TicketReferenzID        INT NULL,
  CategoryID1             INT NULL,
  CategoryID2             INT NULL,
  GroupID                 INT NULL,
  SupporterID             INT NULL,
  CreateDate              DATETIME NULL,
  EditDate                DATETIME NULL,
  CreateUserID            INT NULL,
  UpdateDate              DATETIME NULL,
  UpdateUserID            INT NULL,
  Expense                 DECIMAL(18,2) NULL,
  Published               INT NULL,
  UniqID                  VARCHAR(50) NULL,
  TypeID                  INT NULL,
  isProblem               INT NULL,
  CreatedFromTemplateID   INT NULL,
  IncidentImpactID        INT NULL,
  IncidentUrgencyID       INT NULL,
  EscalationLevel         INT NULL,
  EscalationDate          DATETIME NULL,
  EscalationType          INT NULL,
  Draft                   INT NULL DEFAULT NULL,        -- every query wants Draft IS NULL
  ServiceID               INT NULL,
  SLAID                   INT NULL,
  archived                INT NULL DEFAULT 0,
  PRIMARY KEY (ID)
);

CREATE TABLE hm_TicketEvent (
  ID                  INT NOT NULL AUTO_INCREMENT,      -- read back as MAX(ID) after the insert
  TicketID            INT NULL,
  UserID              INT NULL,
  TicketStatusID      INT NULL,
  EventDescr          LONGTEXT NULL,                    -- the whole mail body
  Expense             DECIMAL(18,2) NULL,
  CreateDate          DATETIME NULL,
  EventDate           DATETIME NULL,
  CreateUserID        INT NULL,
  UpdateDate          DATETIME NULL,
  UpdateUserID        INT NULL,
  CostGroupID         INT NULL,
  CostRatePerMinute   DECIMAL(18,6) NULL,
  Cat1IDForCostGroup  INT NULL,
  IFrameID            VARCHAR(255) NULL,
  NotPublic           INT NULL,
  MailSubject         VARCHAR(1000) NULL,
  Invoiced            INT NULL,
  PRIMARY KEY (ID)
);

CREATE TABLE hm_TicketStatus (
  ID     INT NOT NULL,
  Descr  VARCHAR(255) NULL,
  PRIMARY KEY (ID)
);

CREATE TABLE hm_TicketPrio (
  TicketPrioID  INT NOT NULL,
  Descr         VARCHAR(255) NULL,
  PRIMARY KEY (TicketPrioID)
);

CREATE TABLE hm_TicketType (
  type_id    INT NOT NULL,
  type_name  VARCHAR(255) NULL,
  PRIMARY KEY (type_id)
);

CREATE TABLE hm_TicketFromEmail (
  TicketID      INT NULL,
  MessageID     VARCHAR(500) NULL,
  ImportStatus  VARCHAR(20) NULL,                       -- 'OK', 'FEHLER' or ''
  CreateDate    DATETIME NULL,
  CreateUserID  INT NULL
);

CREATE TABLE hm_TicketContactDate (
  TicketID   INT NULL,
  ContactID  INT NULL
);

CREATE TABLE hm_TicketSupporter (
  TicketID    INT NULL,
  UserID      INT NULL,
  removeDate  INT NOT NULL DEFAULT 0                    -- inserted without it, read "removeDate = 0"
);

CREATE TABLE hm_TicketGroup (
  TicketID    INT NULL,
  GroupID     INT NULL,
  removeDate  INT NOT NULL DEFAULT 0                    -- as hm_TicketSupporter
);

CREATE TABLE hm_TicketDevice (
  TicketID  INT NULL,
  DeviceID  INT NULL
);

CREATE TABLE hm_TicketMandant (
  TicketID     INT NULL,
  MandantenID  INT NULL,
  Active       INT NOT NULL DEFAULT 1                   -- inserted without it, joined "AND Active = 1"
);

CREATE TABLE hm_Mandant (
  ID              INT NOT NULL,
  Mandant         VARCHAR(255) NULL,
  SendFromAdress  VARCHAR(255) NULL,
  PRIMARY KEY (ID)
);

CREATE TABLE hm_Interest (
  ticket_id  INT NULL,
  user_id    INT NULL
);

CREATE TABLE hm_InterestGroup (
  TicketID  INT NULL,
  GroupID   INT NULL
);

CREATE TABLE hm_TicketForm (
  TicketID  INT NULL,
  FormID    INT NULL
);

CREATE TABLE hm_TicketLocation (
  TicketID            INT NULL,
  Active              INT NULL,
  RoomID              INT NULL,
  FloorID             INT NULL,
  BuildingID          INT NULL,
  LocationID          INT NULL,
  LocationLogGroupID  INT NULL,
  Createdate          DATETIME NULL,
  Createuserid        INT NULL
);

CREATE TABLE hm_MergedTicket (
  OldTicketID  INT NULL,
  NewTicketID  INT NULL
);

CREATE TABLE hm_TicketRequiredAction (                  -- only TicketID: joined with hm_Ticket,
  TicketID  INT NULL                                    -- whose columns are named unqualified
);

CREATE TABLE hm_TicketDesireDateChange (
  TicketID    INT NULL,
  DesireDate  DATETIME NULL,
  OnHold      DATETIME NULL,
  CreateDate  DATETIME NULL,
  UserID      INT NULL
);

CREATE TABLE hm_Decisor (
  ticketid  INT NULL
);

CREATE TABLE hm_TicketBasket (
  UserID    INT NULL,
  TicketID  INT NULL
);

CREATE TABLE hm_WF_Activity (
  ActivityID  INT NOT NULL,
  TicketID    INT NULL,
  PRIMARY KEY (ActivityID)
);

CREATE TABLE hm_TicketListCache (
  Timestamp  BIGINT NULL                                -- Unix seconds (UTC)
);

-- ------------------------------------------------------------------ escalation

CREATE TABLE hm_EscalationHistory (
  EscalationLevel  INT NULL,
  EscalationDate   DATETIME NULL,
  EscalationType   INT NULL,
  TicketID         INT NULL
);

CREATE TABLE hm_TicketEscalation (
  TicketID       INT NOT NULL,
  currentlvl     INT NOT NULL DEFAULT 0,
  Esc_lvl_1      DATETIME NULL,
  Esc_lvl_2      DATETIME NULL,
  Esc_lvl_3      DATETIME NULL,
  Esc_lvl_4      DATETIME NULL,
  Esc_lvl_5      DATETIME NULL,
  reached_lvl_1  DATETIME NULL,
  reached_lvl_2  DATETIME NULL,
  reached_lvl_3  DATETIME NULL,
  reached_lvl_4  DATETIME NULL,
  reached_lvl_5  DATETIME NULL,
  PRIMARY KEY (TicketID)
);

CREATE TABLE hm_ServiceLvlAgreement (
  ID            INT NOT NULL,
  ServiceLvlID  INT NULL,
  ServiceID     INT NULL,
  PRIMARY KEY (ID)
);

CREATE TABLE hm_ServiceLevel (
  ID  INT NOT NULL,
  PRIMARY KEY (ID)
);

CREATE TABLE hm_ServiceEscalationGroup (
  ServiceID      INT NULL,
  EscalationLvl  INT NULL,
  GroupID        INT NULL,
  sendMail       INT NOT NULL DEFAULT 0                 -- CBool(); NULL would throw
);

-- ------------------------------------------------------------------ users, groups, categories, contacts

CREATE TABLE hm_Users (
  user_id                INT NOT NULL AUTO_INCREMENT,   -- the LDAP sync inserts, then looks the user up
  name                   VARCHAR(255) NULL,
  username               VARCHAR(255) NULL,
  password               VARCHAR(255) NULL,
  email                  VARCHAR(255) NULL,
  language_type          VARCHAR(10) NULL,
  registerDate           DATETIME NULL,
  block                  INT NOT NULL DEFAULT 0,
  sendEmail              INT NOT NULL DEFAULT 0,
  Deleted                INT NULL DEFAULT 0,
  changePW               INT NULL,
  ADGuid                 VARCHAR(64) NULL,
  RandomUserID2          VARCHAR(255) NULL,
  PushMessageCreate      INT NOT NULL DEFAULT 0,        -- CInt(); NULL would throw
  PushMessageEdit        INT NOT NULL DEFAULT 0,
  PushMessageAssign      INT NOT NULL DEFAULT 0,
  PushMessageClose       INT NOT NULL DEFAULT 0,
  PushMessageEscalation  INT NOT NULL DEFAULT 0,
  PRIMARY KEY (user_id)
);

CREATE TABLE hm_UserGroups (
  user_id   INT NOT NULL,
  group_id  INT NOT NULL,
  PRIMARY KEY (user_id, group_id)
);

CREATE TABLE hm_Groups (
  group_id  INT NOT NULL,
  name      VARCHAR(255) NULL,
  PRIMARY KEY (group_id)
);

CREATE TABLE hm_GroupRights (
  group_id  INT NOT NULL,
  right_id  INT NOT NULL,                               -- 26 = may edit tickets, 222 = no mails
  PRIMARY KEY (group_id, right_id)
);

CREATE TABLE hm_Rights (
  RightID  INT NOT NULL,
  PRIMARY KEY (RightID)
);

CREATE TABLE hm_GroupCategory (
  group_id     INT NOT NULL,
  category_id  INT NOT NULL,
  PRIMARY KEY (group_id, category_id)
);

CREATE TABLE hm_Categories (
  id                             INT NOT NULL,
  root_id                        INT NULL,
  published                      INT NULL,
  name                           VARCHAR(255) NULL,
  DESIRETIME_Minutes             INT NULL,
  DESIRETIME_Hours               INT NULL,
  DESIRETIME_Days                INT NULL,
  UseRootEscalation              INT NULL,
  InformContact                  INT NULL,
  DefaultGroupID                 INT NULL,
  EscalationFirstHintPercent     INT NULL,
  EscalationSecondHintPercent    INT NULL,
  EscalationThirdHintPercent     INT NULL,
  EscalationFirstStepMinutes     INT NULL,
  EscalationSecondStepMinutes    INT NULL,
  EscalationFirstStepAddEmail    VARCHAR(255) NULL,
  EscalationSecondStepAddEmail1  VARCHAR(255) NULL,
  EscalationSecondStepAddEmail2  VARCHAR(255) NULL,
  EscalationFirstHintSendMail    INT NULL,
  EscalationSecondHintSendMail   INT NULL,
  EscalationThirdHintSendMail    INT NULL,
  PRIMARY KEY (id)
);

CREATE TABLE hm_Contacts (
  contact_id   INT NOT NULL AUTO_INCREMENT,             -- the LDAP sync inserts, then looks the contact up
  name         VARCHAR(255) NULL,
  email        VARCHAR(255) NULL,
  published    INT NULL,
  user_id      INT NULL,
  sendEmails   INT NOT NULL DEFAULT 1,                  -- never inserted; Convert.ToInt32() on NULL throws
  CompanyID    INT NULL,
  company      VARCHAR(255) NULL,
  phone        VARCHAR(100) NULL,
  fax          VARCHAR(100) NULL,
  mobil        VARCHAR(100) NULL,
  Surname      VARCHAR(255) NULL,
  Prename      VARCHAR(255) NULL,
  Salutation   VARCHAR(100) NULL,
  street       VARCHAR(255) NULL,
  plz          VARCHAR(20) NULL,
  city         VARCHAR(255) NULL,
  state        VARCHAR(255) NULL,
  country      VARCHAR(255) NULL,
  important    INT NULL,
  personalno   VARCHAR(100) NULL,
  building     VARCHAR(255) NULL,
  room         VARCHAR(255) NULL,
  floor        VARCHAR(255) NULL,
  costcenter   VARCHAR(255) NULL,
  misc         TEXT NULL,
  department   VARCHAR(255) NULL,
  created      DATETIME NULL,
  updated      DATETIME NULL,
  ADGuid       VARCHAR(64) NULL,
  NativeGUID   VARCHAR(64) NULL,
  MandantenID  INT NULL,
  PRIMARY KEY (contact_id)
);

CREATE TABLE hm_ContactMailAddress (                    -- joined with hm_Contacts, whose contact_id,
  ContactID    INT NULL,                                -- email, name and published are named
  MailAddress  VARCHAR(255) NULL                        -- unqualified
);

CREATE TABLE hm_Company (
  CompanyID  INT NOT NULL AUTO_INCREMENT,               -- the LDAP sync inserts, then looks it up by name
  Company    VARCHAR(255) NULL,
  Deleted    INT NULL DEFAULT 0,
  PRIMARY KEY (CompanyID)
);

CREATE TABLE hm_ContactToEmployee (
  ContactID   INT NULL,
  EmployeeID  INT NULL,
  Published   INT NULL
);

CREATE TABLE hm_AuthLDAP (
  Server        VARCHAR(255) NULL,
  Domain        VARCHAR(255) NULL,
  BaseDN        VARCHAR(500) NULL,
  LDAPType      INT NULL,
  Filter        VARCHAR(1000) NULL,
  LDAPUser      VARCHAR(255) NULL,
  LDAPPassword  VARCHAR(1000) NULL,                     -- base64
  Port          VARCHAR(10) NULL
);

-- ------------------------------------------------------------------ mail import and notification

CREATE TABLE hm_MailAccounts (
  MailAccountID            INT NOT NULL AUTO_INCREMENT, -- WriteAccessTokenInDB inserts accounts
  Active                   INT NULL,
  MailServer               VARCHAR(255) NULL,
  MailUser                 VARCHAR(255) NULL,
  MailPassword             VARCHAR(1000) NULL,
  PWisEncrypted            INT NOT NULL DEFAULT 0,      -- "= 1" on DBNull throws; not inserted
  CategoryID               INT NULL,
  GroupID                  VARCHAR(255) NULL,           -- read with ToString into a String
  SupporterID              INT NULL,
  ContactID                INT NULL,
  LeaveMessages            INT NULL,
  maildomain               VARCHAR(255) NULL,
  MaildomainKeepInbox      INT NULL,
  SecureConnection         VARCHAR(50) NULL,
  ResponseToSender         VARCHAR(10) NULL,
  CatForSender             INT NULL,
  checkAutoReplys          INT NULL,
  UseIFrame                INT NULL,
  TicketEditOnly           INT NULL,
  subjectfilter            INT NULL,
  replyaddress             VARCHAR(255) NULL,
  replyname                VARCHAR(255) NULL,
  replymailtemplateid      INT NULL,
  TicketTypeID             INT NULL,
  MandantenID              INT NULL,
  ReplyTpl4TicketEditOnly  INT NULL,
  ClientID                 VARCHAR(300) NULL,
  TenantID                 VARCHAR(300) NULL,
  accessToken              LONGTEXT NULL,
  encryptedAccessToken     LONGTEXT NULL,               -- optional; probed with COL_LENGTH
  PRIMARY KEY (MailAccountID)
);

CREATE TABLE hm_MailBlacklist (
  Mailaddress  VARCHAR(255) NULL
);

CREATE TABLE hm_DocumentBlacklist (
  DocumentName  VARCHAR(255) NULL,
  DocumentHash  VARCHAR(64) NULL                        -- MD5, upper-case hex
);

CREATE TABLE hm_SubjectFilters (
  SubjectFilter  VARCHAR(255) NULL,
  Active         INT NULL
);

CREATE TABLE hm_CategoryMailSender (
  AddressOrSubject  INT NULL,                           -- 1 address, 2 subject regex, 3 domain
  MailAddress       VARCHAR(255) NULL,
  CategoryID        INT NULL,
  GroupID           INT NULL,
  SupporterID       INT NULL,
  TicketTypeID      INT NULL,
  DesiredDate       INT NULL,                           -- a number of days
  TicketPrioID      INT NULL
);

CREATE TABLE hm_MailTemplates (
  TemplateID  INT NOT NULL,
  MandantID   INT NULL,
  MailType    VARCHAR(100) NULL,
  Subject     VARCHAR(1000) NULL,
  Content     LONGTEXT NULL,
  Active      INT NULL,
  PRIMARY KEY (TemplateID)
);

CREATE TABLE hm_configuration (
  ConfigurationName  VARCHAR(255) NOT NULL,
  Configuration      TEXT NULL,
  PRIMARY KEY (ConfigurationName)
);

CREATE TABLE hm_MailRecipientsForEvent (
  TicketEventID  INT NULL,
  eMail          VARCHAR(255) NULL,
  RealName       VARCHAR(255) NULL,
  RecipientType  VARCHAR(20) NULL
);

CREATE TABLE hm_MailToFromTicketEvent (
  TicketEventID  INT NULL,
  eMail          VARCHAR(255) NULL,
  RealName       VARCHAR(255) NULL,
  AddressSource  VARCHAR(50) NULL,
  Service        VARCHAR(20) NULL
);

CREATE TABLE hm_MailsSendTo (
  Recipient      VARCHAR(255) NULL,
  Title          VARCHAR(255) NULL,
  TicketEventID  INT NULL,
  SentTo         VARCHAR(50) NULL,
  CreateDate     DATETIME NULL
);

CREATE TABLE hm_Messages (
  ID             INT NOT NULL AUTO_INCREMENT,           -- put out by the insert itself (OUTPUT INSERTED.ID)
  Message        TEXT NULL,
  CreateDate     DATETIME NULL,
  Active         INT NULL,
  MessageTypeID  INT NULL,
  CreateUserID   INT NULL,
  PRIMARY KEY (ID)
);

CREATE TABLE hm_UserMessages (
  UserID     INT NULL,
  MessageID  INT NULL
);

CREATE TABLE hm_ServicesData (
  ServiceType    VARCHAR(50) NULL,
  StartDate      DATETIME NULL,
  Version        VARCHAR(20) NULL,
  PathToService  VARCHAR(1000) NULL,
  ServiceActive  INT NULL
);

-- ------------------------------------------------------------------ attachments

CREATE TABLE hm_Attachment (
  AttachmentID     INT NOT NULL AUTO_INCREMENT,         -- read back as MAX(AttachmentID)
  FileName         VARCHAR(255) NULL,
  ChangedFileName  VARCHAR(255) NULL,
  FileExtension    VARCHAR(20) NULL,
  FileSize         BIGINT NULL,
  CreateDate       DATETIME NULL,
  CreateUser       VARCHAR(255) NULL,
  CreateUserID     INT NULL,
  UpdateDate       DATETIME NULL,
  UpdateUser       VARCHAR(255) NULL,
  AttachmentTypID  INT NULL,
  PRIMARY KEY (AttachmentID)
);

CREATE TABLE hm_TicketAttachment (
  TicketID      INT NULL,
  AttachmentID  INT NULL
);

-- ------------------------------------------------------------------ ticket templates

CREATE TABLE hm_TicketTemplate (                        -- read with hm_TicketTemplate.*
  TicketTemplateID   INT NOT NULL,
  title              VARCHAR(255) NULL,
  ShortDescr         VARCHAR(500) NULL,
  LongDescr          LONGTEXT NULL,
  GroupID            INT NULL,
  SupporterID        INT NULL,
  Category1ID        INT NULL,
  Category2ID        INT NULL,
  PrioID             INT NULL,
  CreateUserID       INT NULL,
  ContactID          INT NULL,
  TypeID             INT NULL,
  MandantenID        INT NULL,
  IncidentImpactID   INT NULL,
  IncidentUrgencyID  INT NULL,
  RepeatMode         INT NULL,
  RepeatDays         INT NULL,
  DaysOfWeek         VARCHAR(20) NULL,                  -- digits, e.g. '1,3,5'
  DayOfMonth         INT NULL,                          -- 99 = last day
  MonthOfYear        INT NULL,
  StartTimePoint     VARCHAR(8) NULL,                   -- 'HH:MM'
  OneTimePoint       DATETIME NULL,                     -- read as OnetimePoint
  SerialTicket       INT NULL,
  LastCreation       DATETIME NULL,
  isActive           INT NULL,
  PRIMARY KEY (TicketTemplateID)
);

CREATE TABLE hm_CategoryForms (
  TicketTemplateID  INT NULL,
  FormID            INT NULL,
  Deleted           INT NULL
);

CREATE TABLE hm_TicketTemplateGroup (
  TicketTemplateID  INT NULL,
  GroupID           INT NULL
);

CREATE TABLE hm_TicketTemplateSupporter (
  TicketTemplateID  INT NULL,
  UserID            INT NULL
);

CREATE TABLE hm_TicketTemplateAssets (
  TicketTemplateID  INT NULL,
  DeviceID          INT NULL
);

CREATE TABLE hm_InterestTemplate (
  TicketTemplateID  INT NULL,
  UserID            INT NULL
);

CREATE TABLE hm_InterestTemplateGroup (
  TicketTemplateID  INT NULL,
  GroupID           INT NULL
);

CREATE TABLE hm_TicketTemplateAttachment (              -- TicketTemplateID is named unqualified
  TicketTemplateID  INT NULL,                           -- in a join with hm_Attachment
  AttachmentID      INT NULL
);

-- The service copies every column of hm_DefFieldValueTemplate except TicketTemplateID (spelled
-- exactly so) into hm_DefFieldValue. Both tables hold the same site-specific value columns and
-- nothing else; FieldValue1 stands for them.
CREATE TABLE hm_DefFieldValueTemplate (
  TicketTemplateID  INT NOT NULL,
  FieldValue1       VARCHAR(255) NULL,
  PRIMARY KEY (TicketTemplateID)
);

CREATE TABLE hm_DefFieldValue (
  TicketID     INT NOT NULL,
  FieldValue1  VARCHAR(255) NULL,
  PRIMARY KEY (TicketID)
);

CREATE TABLE hm_UserDefFieldValueTemplate (
  TemplateID           INT NULL,
  UserDefFieldValueID  INT NULL
);

CREATE TABLE hm_UserDefFieldValueTicket (
  UserDefFieldValueID  INT NULL,
  TicketID             INT NULL
);

-- ------------------------------------------------------------------ cost accounting

CREATE TABLE hm_CostDefault (
  CostGroupID  INT NULL,
  StartDate    DATETIME NULL
);

CREATE TABLE hm_CostGroup (
  CostGroupID  INT NOT NULL,
  PRIMARY KEY (CostGroupID)
);

CREATE TABLE hm_CostGroupRate (
  CostGroupID  INT NULL,
  CostRateID   INT NULL,
  StartDate    DATETIME NULL
);

CREATE TABLE hm_CostRate (
  CostRateID      INT NOT NULL,
  CostRate        DECIMAL(18,4) NULL,
  CostEntityID    INT NULL,
  CostCurrencyID  INT NULL,
  PRIMARY KEY (CostRateID)
);

CREATE TABLE hm_CostEntity (
  CostEntityID  INT NOT NULL,
  PerMinute     DECIMAL(18,6) NULL,
  PRIMARY KEY (CostEntityID)
);

CREATE TABLE hm_CostCurrency (
  CostCurrencyID  INT NOT NULL,
  PRIMARY KEY (CostCurrencyID)
);

CREATE TABLE hm_CostCategories (
  CategoryID   INT NULL,
  CostGroupID  INT NULL,
  StartDate    DATETIME NULL
);

-- ------------------------------------------------------------------ Asset.Desk (read only, with ASSETDESK on)

CREATE TABLE Employee (
  EmployeeID       INT NOT NULL,
  Name             VARCHAR(255) NULL,
  Prename          VARCHAR(255) NULL,
  Email            VARCHAR(255) NULL,
  Username         VARCHAR(255) NULL,
  Company          VARCHAR(255) NULL,
  Personalnumber   VARCHAR(100) NULL,
  Phone            VARCHAR(100) NULL,
  Fax              VARCHAR(100) NULL,
  Mobile           VARCHAR(100) NULL,
  Remark           TEXT NULL,
  ADguid           VARCHAR(64) NULL,
  DepartmentID     INT NULL,
  CostCenterID     INT NULL,
  RoomID           INT NULL,
  FloorID          INT NULL,
  BuildingID       INT NULL,
  LocationID       INT NULL,
  IsADDeactivated  INT NULL,
  DateOut          DATETIME NULL,
  PRIMARY KEY (EmployeeID)
);

CREATE TABLE Department (
  DepartmentID    INT NOT NULL,
  DepartmentName  VARCHAR(255) NULL,
  PRIMARY KEY (DepartmentID)
);

CREATE TABLE CostCenter (
  CostCenterID    INT NOT NULL,
  CostCenterName  VARCHAR(255) NULL,
  PRIMARY KEY (CostCenterID)
);

CREATE TABLE Room (
  RoomID      INT NOT NULL,
  RoomName    VARCHAR(255) NULL,
  BuildingID  INT NULL,
  FloorID     INT NULL,
  PRIMARY KEY (RoomID)
);

CREATE TABLE Building (
  BuildingID    INT NOT NULL,
  BuildingName  VARCHAR(255) NULL,
  PRIMARY KEY (BuildingID)
);

CREATE TABLE Floor (
  FloorID    INT NOT NULL,
  FloorName  VARCHAR(255) NULL,
  PRIMARY KEY (FloorID)
);

CREATE TABLE LogGroup (
  LogGroupID  INT NOT NULL,
  RefID       INT NULL,
  RefType     INT NULL,                                 -- 8 room, 9 location, 15 building, 16 floor
  PRIMARY KEY (LogGroupID)
);
