-- Seed rows a run on this machine needs, loaded after database/schema.sql: meta_setting names the system
-- and points api_central / api_admin at this machine's stand-ins (the code appends paths to them, so they
-- end with "/"); the project format rows give 021's Options binding whole numbers and a boolean.
INSERT INTO [dbo].[meta_setting] ([str_property], [str_value], [time_created], [time_modified]) VALUES
  (N'systemid', N'1', GETDATE(), GETDATE()),
  (N'system_name', N'Melroro', GETDATE(), GETDATE()),
  (N'api_central', N'http://127.0.0.1:5081/', GETDATE(), GETDATE()),
  (N'api_admin', N'http://127.0.0.1:5082/', GETDATE(), GETDATE()),
  (N'project_format_0_length', N'2', GETDATE(), GETDATE()),
  (N'project_format_1_length', N'3', GETDATE(), GETDATE()),
  (N'project_format_without_dash', N'False', GETDATE(), GETDATE());
-- The program's own settings for a run here: its report threads; its web folder beside (not in) the program's
-- folder, which the configuration file watcher walks and which Mono can't walk with the program's "shared\pdfmerge\"
-- folder names in it, also the file manager's folder whose size 054 measures; its Postmark URL on the Postmark
-- stand-in (stubs/OutsideApis, offset 0); and its SMTP server, the start command's SMTP stand-in (port 25 of 127.0.0.13).
INSERT INTO [dbo].[meta_setting] ([str_property], [str_value], [time_created], [time_modified]) VALUES
  (N'report_max_workers', N'1', GETDATE(), GETDATE()),
  (N'smtpserver', N'127.0.0.13', GETDATE(), GETDATE()),
  (N'system_basepath_web', N'../web/', GETDATE(), GETDATE()),
  (N'filemanagerbasepath', N'../web/', GETDATE(), GETDATE()),
  (N'system_postmark_api_url', N'http://127.0.0.1:5100', GETDATE(), GETDATE());
-- The GPS server's port on this machine (the start command moves it with the other ports) and its export of
-- vehicles' positions to Zennoto (stubs/OutsideApis).
INSERT INTO [dbo].[meta_setting] ([str_property], [str_value], [time_created], [time_modified]) VALUES
  (N'gps_port', N'5090', GETDATE(), GETDATE()),
  (N'gps_exportcoords', N'1', GETDATE(), GETDATE());
-- Rows every real system holds: its web pages' address (read once at start, ends in "/"; the product's pages on
-- the central stand-in), its mail sender, its system manager's address (020's GPS server and 022's supplier-invoice
-- rejections mail it), the "system" user whose quick-login hash the product's API and pages take
-- as key, and the article properties the imports look their values up by.
INSERT INTO [dbo].[meta_setting] ([str_property], [str_value], [time_created], [time_modified]) VALUES
  (N'system_base_full_url', N'http://127.0.0.1:5081/system/', GETDATE(), GETDATE()),
  (N'system_email', N'melroro@system.example', GETDATE(), GETDATE()),
  (N'adminEmailSystemManager', N'manager@system.example', GETDATE(), GETDATE());
INSERT INTO [dbo].[salesman] ([str_name], [str_username], [str_quicklogin_hash], [int_deleted], [time_created], [time_modified]) VALUES
  (N'system', N'system', N'a3f1c2e4b5d6978812ab34cd56ef7890', 0, GETDATE(), GETDATE());
INSERT INTO [dbo].[object_property] ([str_name], [str_displayname], [str_table], [str_field], [str_fieldtype], [int_propertysort]) VALUES
  (N'article_supplier', N'Leverantör', N'article', N'int_supplier', N'property', 1),
  (N'article_category', N'Kategori', N'article', N'int_category', N'property', 2),
  (N'article_unit', N'Enhet', N'article', N'int_unit', N'property', 3);
-- 079's speed limits: the ISA database is the stand-in database "isa" beside this one (stubs/SqlServer/isa.sql).
INSERT INTO [dbo].[meta_setting] ([str_property], [str_value], [time_created], [time_modified]) VALUES
  (N'system_isa_active', N'1', GETDATE(), GETDATE()),
  (N'system_isa_connectionstring', N'Data Source=127.0.0.1,14331;Initial Catalog=isa;User ID=sa;Password=x', GETDATE(), GETDATE());
