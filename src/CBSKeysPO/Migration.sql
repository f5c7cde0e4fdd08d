-- The program's own tables in POST: Reconcile fills them (CompareRecon) but never creates them.
-- Run once on POST before the first reconciliation.
USE POST
GO
CREATE TABLE [dbo].[Migration_Summary] ([M_type] [int] NULL, [scheme] [varchar](3) NULL, [sp_count] [int] NULL, [sp_amount] [money] NULL, [sp_sign] [int] NULL, [iy_count] [int] NULL, [iy_amount] [float] NULL, [iy_sign] [int] NULL) ON [PRIMARY]
CREATE TABLE [dbo].[Migration_Disc] ([R_Rule] [varchar](2) NULL, [Scheme] [varchar](3) NULL, [acctno] [varchar](20) NULL, [SP_Diff1] [varchar](255) NULL, [IY_Diff1] [varchar](255) NULL, [SP_Diff2] [varchar](255) NULL, [IY_Diff2] [varchar](255) NULL, [ele_man] [char](1) NULL) ON [PRIMARY]
GO
