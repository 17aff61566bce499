-- The office database (stands in for the shipped Access oa.mdb). The OleDb stand-in (stubs/OleDb) builds
-- App_Data/oa.mdb, a SQLite file, from this script on first open. Yes/No columns are bit, Now() defaults
-- are datetime('now','localtime'), saved queries are rows of savedQueries with parameters ?1, ?2...

create table setting (
  keyword varchar(50) primary key collate nocase,
  val memo
);

create table units (
  ID integer primary key autoincrement,
  unitname varchar(50) collate nocase,
  parentID int default 0,
  sortNum int default 0
);

create table users (
  ID integer primary key autoincrement,
  name varchar(50) collate nocase,
  pass varchar(50),
  unitid int default 0,
  sortNum int default 0,
  active bit default 1,
  IsRector bit default 0,
  sysAdm bit default 0,
  enUpload bit default 0,
  allowSendSms bit default 0,
  manageUnit memo default '',
  powerLev varchar(10) default '低',
  mobilePhone varchar(20),
  Mail varchar(100),
  visibleFileds varchar(255),
  contactClass memo default ''
);

create table wf (
  ID integer primary key autoincrement,
  MakerID int,
  Users memo,
  class varchar(50),
  subject varchar(255),
  taskCont memo,
  startTime datetime,
  endTime datetime,
  importLev varchar(20),
  enOtherJoin bit default 0,
  buildTime datetime default (datetime('now','localtime')),
  lastModify datetime,
  edited bit default 0
);

create table detail (
  ID integer primary key autoincrement,
  taskID int,
  UserID int,
  complete bit default 0,
  timeMark datetime default (datetime('now','localtime'))
);

create table talkAboutTask (
  ID integer primary key autoincrement,
  TaskID int,
  UserID int,
  Content memo,
  TimeMark datetime default (datetime('now','localtime')),
  OnlyForMaker bit default 0
);

create table ReadLog (
  ID integer primary key autoincrement,
  TaskID int,
  UserID int,
  ReadTime datetime default (datetime('now','localtime'))
);

create table calendar (
  ID integer primary key autoincrement,
  UserID int,
  subject varchar(255),
  class varchar(50),
  content memo,
  startTime datetime,
  complete bit default 0
);

create table contact (
  ID integer primary key autoincrement,
  firstChar varchar(1),
  UserID int,
  name varchar(50) collate nocase,
  post varchar(50),
  org varchar(100),
  address varchar(255),
  zip varchar(20),
  birthday datetime,
  tel varchar(50),
  fax varchar(50),
  email varchar(100),
  web varchar(255),
  qq varchar(50),
  msn varchar(100),
  photo varchar(100),
  class varchar(50),
  comment memo,
  pub bit default 0
);

create table docs (
  ID integer primary key autoincrement,
  title varchar(255),
  content memo,
  authorID int,
  authorName varchar(50),
  secLev varchar(10),
  enOpin bit default 0,
  infoType varchar(50),
  readers memo,
  buildTime datetime default (datetime('now','localtime')),
  lastModify datetime,
  clickTimes int default 0
);

create table docOpinion (
  ID integer primary key autoincrement,
  DocID int,
  content memo,
  authorID int,
  authorName varchar(50),
  buildTime datetime default (datetime('now','localtime'))
);

create table sms (
  ID integer primary key autoincrement,
  FromID int,
  Users memo,
  oriUsers memo,
  readYet memo,
  subject varchar(255),
  content memo,
  Files memo,
  sendTime datetime default (datetime('now','localtime')),
  deletedFromOutBox bit default 0
);

create table savedQueries (
  name varchar(64) primary key collate nocase,
  sql memo
);

-- index.aspx and callback.aspx: the user's open tasks, new messages and coming calendar entries, seven
-- at most; the markup binds ID, subject and endTime / fromName / startTime.
insert into savedQueries values ('Incomplete',
  'select ID,subject,endTime from wf as maintab
   where Users like ''%|'' || ?1 || ''|%'' and startTime <= datetime(''now'',''localtime'')
   and not exists (select ID from detail where taskID = maintab.ID and UserID = ?1 and complete = true)
   order by endTime is null, endTime, startTime limit 7');
insert into savedQueries values ('getNewSMS',
  'select ID,subject,(select [name] from users where ID = maintab.FromID) as fromName from sms as maintab
   where Users like ''%|'' || ?1 || ''|%'' and (readYet is null or not readYet like ''%|'' || ?1 || ''|%'')
   order by sendTime desc limit 7');
insert into savedQueries values ('getNewRc',
  'select ID,subject,startTime from calendar where UserID = ?1 and complete = false order by startTime limit 7');
-- orgTree.aspx and editorg.aspx: the highest sortNum among the units under a parent.
insert into savedQueries values ('getMaxSortNum_Unit',
  'select max(sortNum) from units where parentID = ?1');

insert into setting values ('comAbbName', '示例公司');
insert into setting values ('comFullName', '示例有限公司');
insert into setting values ('sysName', '内部办公系统');
insert into setting values ('initPass', '123456');
insert into setting values ('loginMode', 'inputName');
insert into setting values ('assignMode', '2|0');
insert into setting values ('browseMode', '2|0');
insert into setting values ('enReMark', 'True');
insert into setting values ('enDelReply', '13');
insert into setting values ('taskType', '日常工作;会议;出差;私事');
insert into setting values ('infoType', '通知;公告;新闻;规章制度');
insert into setting values ('links', '');
insert into setting values ('enSms', 'False');
insert into setting values ('smsPlatform', 'A');
insert into setting values ('smsUserID', '');
insert into setting values ('smsPwd', '');
insert into setting values ('smsTaskNotify', 'False');
insert into setting values ('smsFinishNotify', 'False');
insert into setting values ('smsEditNotify', 'False');
insert into setting values ('mailSetting', '');
insert into setting values ('regCode', '');

-- The system administrator, at company level; password admin.
insert into users (name, pass, unitid, sortNum, active, IsRector, sysAdm, enUpload, allowSendSms, manageUnit, powerLev)
  values ('admin', '21232F297A57A5A743894A0E4A801FC3', 0, 1, 1, 1, 1, 1, 1, '', '高');
