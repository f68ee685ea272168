' Builds SqlParameter objects for the mmsSentBoxAttachment columns, one read-only parameterized
' property per column. Each property takes a value and gets the column name from TableColName, or
' from TablePKColNameOld for the two Old properties. It also gets the SqlDbType from TableDataType
' and hands name, value and type to MyDBTools.DBSQLTool.GetSqlParameter. mailSentNo, attNo and the
' two Old properties pass their value through unchanged. The other properties turn an empty input
' into a database null: 0 for the Integer ones, Nothing or "" for the String ones. No state is
' kept here between calls, so the properties can be read in any order.
Imports System.Data.SqlClient

Namespace DataModule.mmsSentBoxAttachment
    Public Class TableDBParameter
        ''' <summary>
        ''' Pairs the OldmailSentNo name with the mailSentNo type, so the parameter for the key's
        ''' earlier value carries the same SqlDbType as the current key parameter; 0 is passed as a
        ''' real value, not turned into a null.
        ''' </summary>
        Public Shared ReadOnly Property OldmailSentNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TablePKColNameOld.OldmailSentNo, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.mailSentNo)
            End Get
        End Property
        ''' <summary>
        ''' A key column gets no null branch: mailSentNo(0) yields a parameter holding 0.
        ''' </summary>
        Public Shared ReadOnly Property mailSentNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.mailSentNo, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.mailSentNo)
            End Get
        End Property
        ''' <summary>
        ''' Uses the attNo type (SmallInt) for the OldattNo name, so both attNo parameters agree in
        ''' type.
        ''' </summary>
        Public Shared ReadOnly Property OldattNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TablePKColNameOld.OldattNo, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attNo)
            End Get
        End Property
        ''' <summary>
        ''' The value comes in as Integer but goes out typed SmallInt, so the caller must keep it
        ''' within -32,768 to 32,767.
        ''' </summary>
        Public Shared ReadOnly Property attNo(ByVal parValue As Integer) As SqlParameter
            Get
                Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attNo, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attNo)
            End Get
        End Property
        Public Shared ReadOnly Property mailYear(ByVal parValue As Integer) As SqlParameter
            Get
                ' 0 stands for no year: mailYear(0) gives a null parameter and mailYear(5) a
                ' parameter holding 5, so a year of 0 can never be written through this property.
                If parValue <> 0 Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.mailYear, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.mailYear)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.mailYear, System.Data.SqlTypes.SqlInt16.Null, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.mailYear)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property mailNo(ByVal parValue As Integer) As SqlParameter
            Get
                ' Same rule as mailYear: mailNo(0) becomes null and any other number is passed as
                ' is.
                If parValue <> 0 Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.mailNo, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.mailNo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.mailNo, System.Data.SqlTypes.SqlInt16.Null, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.mailNo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attFileName(ByVal parValue As String) As SqlParameter
            Get
                ' In VB a String compared with Nothing treats Nothing and "" as equal, so
                ' attFileName(Nothing) and attFileName("") both give a null, while "a.txt" is
                ' passed unchanged.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attFileName, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attFileName)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attFileName, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attFileName)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attExtension(ByVal parValue As String) As SqlParameter
            Get
                ' Follows the attFileName rule, so an empty extension is stored as null rather
                ' than as an empty string.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attExtension, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attExtension)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attExtension, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attExtension)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attContent(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes a null; any other text is passed on as its UTF-8 bytes.
                If parValue <> Nothing Then
                    ' The column type is VarBinary, so the text is encoded first; for example "AB"
                    ' becomes the two bytes 65 and 66.
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attContent, System.Text.Encoding.UTF8.GetBytes(parValue), DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attContent)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attContent, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attContent)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attContentType(ByVal parValue As String) As SqlParameter
            Get
                ' Same empty-to-null rule as the other String properties.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attContentType, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attContentType)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attContentType, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attContentType)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attLength(ByVal parValue As Integer) As SqlParameter
            Get
                ' An attachment length of 0 is written as null, not 0, so a zero-byte attachment
                ' and an unknown length are sent the same way.
                If parValue <> 0 Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attLength, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attLength)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attLength, System.Data.SqlTypes.SqlInt16.Null, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attLength)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attMemo(ByVal parValue As String) As SqlParameter
            Get
                ' Nothing or "" becomes null, any other text is passed as is.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attMemo, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attMemo)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attMemo, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attMemo)
                End If
            End Get
        End Property
        Public Shared ReadOnly Property attDesc(ByVal parValue As String) As SqlParameter
            Get
                ' Same empty-to-null rule as attMemo.
                If parValue <> Nothing Then
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attDesc, parValue, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attDesc)
                Else
                    Return MyDBTools.DBSQLTool.GetSqlParameter(DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableColName.attDesc, System.Data.SqlTypes.SqlString.Null, DB.EMail.DAT.DataModule.mmsSentBoxAttachment.TableDataType.attDesc)
                End If
            End Get
        End Property
    End Class
End Namespace
