''' <summary>
''' Shared enumerations classify database backends, operating states, era-name text styles and error
''' actions, and the interface sets the contract for a connection's lifecycle and for getting
''' commands, adapters, tables and transactions from it.
''' </summary>
Public Enum DatabaseKind
    ''' <summary>
    ''' Integer.MinValue keeps None well apart from the zero-based values of the real backends.
    ''' </summary>
    None = Integer.MinValue
    SqlServer = 0
    MdbJet = 1
    MdbJetDouble = 2
End Enum

Public Enum DatabaseOperateState
    AliveMain = 1
    AliveSub = 2
    Normal = 3
End Enum

Public Enum EraNameTextKind
    NORMAL = 0
    ONE_CHAR = 1
    UPPER = 10
    LOWER = 11
    NUMBER = 20
End Enum

Public Enum ErrorActionKind
    COMMON = 0
    DB_CONNECT = 1
    DB_SELECT = 2
    DB_UPDATE = 3
    EXECUTE = 4
End Enum


Public Interface IDatabaseOperate

    Sub CreatConnection(ByVal bldBuilder As System.Data.Common.DbConnectionStringBuilder)

    Sub DestroyConnection()

    Sub OpenConnection(Optional ByVal isMdb As Boolean = False)

    Sub CloseConnection(Optional ByVal isMdb As Boolean = False)

    ''' <summary>
    ''' ByRef lets an implementation change the caller's SQL string variable.
    ''' </summary>
    Function GetDataCommand(ByRef strSql As String) As System.Data.Common.DbCommand

    Function GetDataAdapter(ByVal cmdCommand As System.Data.Common.DbCommand) As System.Data.Common.DbDataAdapter

    Function GetDataTable(ByVal cmdCommand As System.Data.Common.DbCommand) As DataTable

    Function GetDataTransaction(ByVal enmLevel As System.Data.IsolationLevel) As System.Data.Common.DbTransaction

    Function ConcatDatabaseName(ByRef strTableName As String) As String

    Sub Dispose()

End Interface
