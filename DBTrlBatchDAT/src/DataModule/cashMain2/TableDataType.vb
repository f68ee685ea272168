' Fixes the SQL Server type of each cshMain column as a constant SqlDbType returned by a shared
' read-only property, which TableDBParameter passes as the third argument to GetSqlParameter. Each
' key property serves both the current and the Old key builder, so one entry governs both
' parameters. The properties hold no state and can be read in any order.
Imports DB.TrlBatch.DAT.DataModule.cashMain2
Namespace DataModule.cashMain2

''' <summary>
''' Changing a type here changes what the built parameters declare, but the null values chosen in
''' TableDBParameter (SqlInt16, SqlMoney, SqlString) must be kept in line by hand.
''' </summary>
Public Class TableDataType

#Region "cshMain 專案資料"
    '=== PK ===================================================================

    Public Shared ReadOnly Property csmYear() As SqlDbType
        Get
            ' SmallInt holds −32768 to 32767, although the year builders accept an Integer.
            Return SqlDbType.SmallInt
        End Get
    End Property

    Public Shared ReadOnly Property csmNo() As SqlDbType
        Get
            Return SqlDbType.SmallInt
        End Get
    End Property


    '=== 非PK 欄位===================================================================

    Public Shared ReadOnly Property csmSDate() As SqlDbType
        Get
            ' DateTime is declared here even though the matching builders receive the value as a
            ' String.
            Return SqlDbType.DateTime
        End Get
    End Property


    Public Shared ReadOnly Property csmEDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property
    Public Shared ReadOnly Property csmMemo() As SqlDbType
        Get
            ' NVarChar stores Unicode text; the memo and user columns use it, while flags and
            ' codes use VarChar.
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property csmCnt() As SqlDbType
        Get
            ' This SmallInt is why the csmCnt builder's null branch uses SqlInt16.Null.
            Return SqlDbType.SmallInt
        End Get
    End Property

    Public Shared ReadOnly Property csmMoney() As SqlDbType
        Get
            ' Money keeps amounts to four decimal places; the builders supply Double values and
            ' send 0 as SqlMoney.Null.
            Return SqlDbType.Money
        End Get
    End Property
    Public Shared ReadOnly Property csmInFlag() As SqlDbType
        Get
            ' VarChar is non-Unicode, so flag text is sent without Unicode encoding.
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property csmInDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property csmInMoney() As SqlDbType
        Get
            Return SqlDbType.Money
        End Get
    End Property

    Public Shared ReadOnly Property CreateDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property CreateUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property ModifyDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property ModifyUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    ''' <summary>
    ''' The acv and acp identifiers are VarChar, so they are sent as non-Unicode text.
    ''' </summary>
    Public Shared ReadOnly Property acvTranID() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property acvTranBNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property acvTranDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property acvTranUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property acvExchNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property acpGroupNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property csmBatchNo() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property csmKind() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    ''' <summary>
    ''' The pass and unit-pass entries give date, time, flag, memo and user the same types in the
    ''' same order, keeping both groups alike in shape.
    ''' </summary>
    Public Shared ReadOnly Property csmPassDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property csmPassDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property csmPassFlag() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property csmPassMemo() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property csmPassUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property csmUnitPassDate() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property csmUnitPassDTime() As SqlDbType
        Get
            Return SqlDbType.DateTime
        End Get
    End Property

    Public Shared ReadOnly Property csmUnitPassFlag() As SqlDbType
        Get
            Return SqlDbType.VarChar
        End Get
    End Property

    Public Shared ReadOnly Property csmUnitPassMemo() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property

    Public Shared ReadOnly Property csmUnitPassUser() As SqlDbType
        Get
            Return SqlDbType.NVarChar
        End Get
    End Property
#End Region

End Class
End Namespace
