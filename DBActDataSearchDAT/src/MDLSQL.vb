' Builds and runs SQL Server CREATE TABLE statements for two search tables. seaBaseFieldData holds
' one row per search field, keyed by seaFieldNo, with its SQL text, usage flags and control
' settings. seaUseFieldData ties a field number to department, team and sub-department codes. Each
' shared method assembles one statement string and passes it to GetDbExec. The methods share no
' state, and no foreign key links the tables, so they can run in either order.
Imports System.Data.SqlClient
Imports ToolsFun.MsDbFun


Public Class MDLSQL

#Region "SEARCH TABLES ACCESS"
    Public Shared Sub CreateSeaBaseFieldDataTable()
        ' The vbCrLf breaks only lay out the text for reading. The four flag columns are
        ' varchar(1) with DEFAULT (1), so an insert that omits them stores the character '1'.
        ' seaFieldNo is the clustered primary key, so a repeated field number is rejected.
        Dim strSQL As String = " Create Table " & vbCrLf & _
               "       [dbo].[seaBaseFieldData] " & vbCrLf & _
               "       ( " & vbCrLf & _
               "           [seaFieldNo] [int] NOT NULL " & vbCrLf & _
               "           , [seaFieldName] [varchar](100) NULL" & vbCrLf & _
               "           , [seaFieldSQL] [varchar](2000) NULL" & vbCrLf & _
               "           , [seaGroupTag] [varchar](20) NULL" & vbCrLf & _
               "           , [seaSelectFlag] [varchar](1) NULL CONSTRAINT [DF_seaBaseFieldData_seaSelectFlag]  DEFAULT (1)" & vbCrLf & _
               "           , [seaWhereFlag] [varchar](1) NULL CONSTRAINT [DF_seaBaseFieldData_seaWhereFlag]  DEFAULT (1)" & vbCrLf & _
               "           , [seaGroupFlag] [varchar](1) NULL CONSTRAINT [DF_seaBaseFieldData_seaGroupFlag]  DEFAULT (1)" & vbCrLf & _
               "           , [seaOrderFlag] [varchar](1) NULL CONSTRAINT [DF_seaBaseFieldData_seaOrderFlag]  DEFAULT (1)" & vbCrLf & _
               "           , [seaStopFlag] [varchar](1) NULL" & vbCrLf & _
               "           , [seaStopDate] [datetime] NULL" & vbCrLf & _
               "           , [seaCreateDate] [datetime] NULL" & vbCrLf & _
               "           , [seaLevel] [smallint] NULL" & vbCrLf & _
               "           , [seaDataType] [varchar](1) NULL" & vbCrLf & _
               "           , [seaCtrlType] [varchar](20) NULL" & vbCrLf & _
               "           , [seaMemo] [nvarchar](255) NULL" & vbCrLf & _
               "           , [seaDesc] [nvarchar](255) NULL" & vbCrLf & _
               "           , [seaWhereSQL] [varchar](2000) NULL" & vbCrLf & _
               "           , [seaCtrlName] [nvarchar](50) NULL" & vbCrLf & _
               "           Constraint [PK_seaFieldData] PRIMARY KEY CLUSTERED " & vbCrLf & _
               "           ( " & vbCrLf & _
               "               [seaFieldNo] Asc " & vbCrLf & _
               "           ) " & vbCrLf & _
               "       ) ON [PRIMARY] " & vbCrLf

        ' SQL Server refuses CREATE TABLE for a name that already exists, so this succeeds only
        ' when seaBaseFieldData is absent.
        GetDbExec(strSQL, Nothing, Nothing, Nothing, -1)

    End Sub

    Public Shared Sub CreateSeaUseFieldDataTable()
        ' The three code columns are NOT NULL with an empty-string default and form part of the
        ' four-column key. An insert that omits a code stores '', and each field number may appear
        ' once per department, team and sub-department combination.
        Dim strSQL As String = " Create Table " & vbCrLf & _
               "       [dbo].[seaUseFieldData] " & vbCrLf & _
               "       ( " & vbCrLf & _
               "           [seaFieldNo] [int] NOT NULL  " & vbCrLf & _
               "           , [seaDepCode] [varchar](6) NOT NULL CONSTRAINT [DF_seaUseFieldData_seaDepCode]  DEFAULT ('')  " & vbCrLf & _
               "           , [seaTeamCode] [varchar](6) NOT NULL CONSTRAINT [DF_seaUseFieldData_seaTeamCode]  DEFAULT ('')  " & vbCrLf & _
               "           , [seaSubDepCode] [varchar](6) NOT NULL CONSTRAINT [DF_seaUseFieldData_seaSubDepCode]  DEFAULT ('')  " & vbCrLf & _
               "           Constraint [PK_seaUseFieldData] PRIMARY KEY CLUSTERED " & vbCrLf & _
               "           ( " & vbCrLf & _
               "               [seaFieldNo] Asc " & vbCrLf & _
               "               , [seaDepCode] Asc " & vbCrLf & _
               "               , [seaTeamCode] Asc " & vbCrLf & _
               "               , [seaSubDepCode] Asc " & vbCrLf & _
               "           ) " & vbCrLf & _
               "       ) ON [PRIMARY] " & vbCrLf

        ' As with the other table, this fails if seaUseFieldData already exists.
        GetDbExec(strSQL, Nothing, Nothing, Nothing, -1)
    End Sub
#End Region

End Class
