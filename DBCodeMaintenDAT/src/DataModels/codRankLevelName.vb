' Holds one row of the rank level name table as a serializable object, with a private backing
' field and a public get/set property for each column. It only carries values and does no checking
' or conversion. Each property name matches a column name in TableColName, so a caller can move
' values between this object and the TableDBParameter builders one column at a time.
Option Strict On
Option Explicit On

Namespace DataModels
''' <summary>
''' Every field is a String or an Integer, so the whole object can go through the .NET serialization
''' formatters.
''' </summary>
<Serializable()> _
Public Class codRankLevelName

    Private strAddRalCode As String                         '中職級代碼[varchar]

    Private strAddRalName As String                        '中職級名稱 [nvarchar]

    Private strAddRalAliasNo As String                     '中職級別代碼[varchar]

    Private strAddRalAliasName As String                   '中職級別名稱[nvarchar]

    ''' <summary>
    ''' Integer fields start at 0. The TableDBParameter builders for level and order number send 0
    ''' as SQL NULL, so a value of 0 cannot be stored through them.
    ''' </summary>
    Private intAddRalLevel As Integer                      '職級層次數[smallint]

    ''' <summary>
    ''' Both date fields are kept as strings even though their columns are datetime. No date parsing
    ''' happens here, and whatever text is set is handed on unchanged.
    ''' </summary>
    Private strAddRalCreateDate As String                  '建立日期[datetime]

    Private strAddRalStopFlag As String                    '停用註記[varchar]

    Private strAddRalStopDate As String                   '停用日期[datetime]

    Private intAddRalOrderNo As Integer                    '排序序號[smallint]  

    Public Property ralCode As String                         '中職級代碼[varchar]
        Get
            Return strAddRalCode
        End Get

        Set(ByVal Value As String)
            strAddRalCode = Value
        End Set
    End Property

    Public Property ralName As String                         '中職級名稱[nvarchar]

        Get
            Return strAddRalName
        End Get

        Set(ByVal Value As String)
            strAddRalName = Value
        End Set
    End Property

    Public Property ralAliasNo As String                      '中職級別代碼[varchar]

        Get
            Return strAddRalAliasNo
        End Get

        Set(ByVal Value As String)
            strAddRalAliasNo = Value
        End Set
    End Property

    Public Property ralAliasName As String                         '中職級別名稱[nvarchar]

        Get
            Return strAddRalAliasName
        End Get

        Set(ByVal Value As String)
            strAddRalAliasName = Value
        End Set
    End Property

    Public Property ralLevel As Integer                        '職級層次數[smallint]

        Get
            Return intAddRalLevel
        End Get

        Set(ByVal Value As Integer)
            intAddRalLevel = Value
        End Set
    End Property

    Public Property ralCreateDate As String                        '建立日期[datetime]

        Get
            Return strAddRalCreateDate
        End Get

        Set(ByVal Value As String)
            strAddRalCreateDate = Value
        End Set
    End Property

    Public Property ralStopFlag As String                       '停用註記[varchar]

        Get
            Return strAddRalStopFlag
        End Get

        Set(ByVal Value As String)
            strAddRalStopFlag = Value
        End Set
    End Property

    Public Property ralStopDate As String                          '停用日期[datetime]

        Get
            Return strAddRalStopDate
        End Get

        Set(ByVal Value As String)
            strAddRalStopDate = Value
        End Set
    End Property

    Public Property ralOrderNo As Integer                        '排序序號[smallint]

        Get
            Return intAddRalOrderNo
        End Get

        Set(ByVal Value As Integer)
            intAddRalOrderNo = Value
        End Set
    End Property
End Class
End Namespace
