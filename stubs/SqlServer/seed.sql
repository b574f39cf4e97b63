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
-- folder names in it; and its Postmark URL on the central stand-in (stubs/CentralApi), which answers 404, so the
-- mail threads never call the real host.
INSERT INTO [dbo].[meta_setting] ([str_property], [str_value], [time_created], [time_modified]) VALUES
  (N'report_max_workers', N'1', GETDATE(), GETDATE()),
  (N'system_basepath_web', N'../web/', GETDATE(), GETDATE()),
  (N'system_postmark_api_url', N'http://127.0.0.1:5081/postmark', GETDATE(), GETDATE());
-- 079's speed limits: the ISA database is the stand-in database "isa" beside this one (stubs/SqlServer/isa.sql).
INSERT INTO [dbo].[meta_setting] ([str_property], [str_value], [time_created], [time_modified]) VALUES
  (N'system_isa_active', N'1', GETDATE(), GETDATE()),
  (N'system_isa_connectionstring', N'Data Source=127.0.0.1,14331;Initial Catalog=isa;User ID=sa;Password=x', GETDATE(), GETDATE());
