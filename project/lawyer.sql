create table [案件信息] ([_Identify] INTEGER PRIMARY KEY, [案件名称] VARCHAR(100), [当事人] VARCHAR(100), [案件类型] VARCHAR(20), [案号] VARCHAR(50), [案由分类] VARCHAR(50),
  [受理日期] DATETIME, [开庭时间] DATETIME, [判决送达时间] DATETIME, [裁定送达时间] DATETIME, [标的额] DOUBLE, [代理费] DOUBLE, [扣除税费] DOUBLE,
  [扩展1] VARCHAR(20), [扩展2] VARCHAR(20), [扩展3] VARCHAR(20));
create table [案件进展] ([_Identify] INTEGER PRIMARY KEY, [案件ID] INTEGER, [案件进展] VARCHAR(200), [计划开始时间] DATETIME, [计划完成时间] DATETIME);
create table [案例法规库] ([_Identify] INTEGER PRIMARY KEY, [案件ID] INTEGER, [主题] VARCHAR(200), [关键词1] VARCHAR(50), [关键词2] VARCHAR(50), [关键词3] VARCHAR(50), [分类] VARCHAR(50), [类型] VARCHAR(20));
create table [法规库分类] ([_Identify] INTEGER PRIMARY KEY, [上级] VARCHAR(50), [名称] VARCHAR(50));
create table [案由分类] ([_Identify] INTEGER PRIMARY KEY, [一级] VARCHAR(50), [二级] VARCHAR(50), [三级] VARCHAR(50), [四级] VARCHAR(50));
create table [业务类型] ([_Identify] INTEGER PRIMARY KEY, [业务名称] VARCHAR(50));
create table [事务类型] ([_Identify] INTEGER PRIMARY KEY, [类型名称] VARCHAR(50));
create table [受理机关] ([_Identify] INTEGER PRIMARY KEY, [名称] VARCHAR(50));
create table [用户] ([_Identify] INTEGER PRIMARY KEY, [用户名] VARCHAR(40), [密码] VARCHAR(100));
insert into [用户] ([用户名]) values (null);
create table [提醒] ([_Identify] INTEGER PRIMARY KEY, [案件名称] VARCHAR(100), [提醒事项] VARCHAR(200));
create table [顾问单位] ([_Identify] INTEGER PRIMARY KEY, [单位名称] VARCHAR(40), [负责人] VARCHAR(20), [职务] VARCHAR(20), [单位性质] VARCHAR(20), [单位人数] VARCHAR(20),
  [经营范围] VARCHAR(200), [顾问费] MONEY, [联系人] VARCHAR(20), [联系电话] VARCHAR(30), [QQ] VARCHAR(20), [电子邮件] VARCHAR(30), [地址] VARCHAR(50), [备注] VARCHAR(200));
create table [工作记录] ([_Identify] INTEGER PRIMARY KEY, [单位ID] INTEGER, [参与人员] VARCHAR(40), [事务类型] VARCHAR(16), [开始时间] DATETIME, [结束时间] DATETIME,
  [收费金额] MONEY, [工作时长] INTEGER, [工作内容] TEXT, [业务类型] VARCHAR(16));
create table [顾问合同] ([_Identify] INTEGER PRIMARY KEY, [单位ID] INTEGER, [合同名称] VARCHAR(100));
create table [工作文档] ([_Identify] INTEGER PRIMARY KEY, [单位ID] INTEGER, [文档名称] VARCHAR(100), [附件] VARCHAR(200));
create table [工作流程模板] ([_Identify] INTEGER PRIMARY KEY, [模板名称] VARCHAR(30), [说明] VARCHAR(200));
create table [模板明细] ([_Identify] INTEGER PRIMARY KEY, [模板ID] INTEGER, [流程节点] VARCHAR(30), [顺序] VARCHAR(16));
