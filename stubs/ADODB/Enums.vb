' Stand-in for the ADO COM library (ADODB), handing on to MySqlConnector and Mono.Data.Sqlite.
' The enums hold only the members the parts name, with ADO's values.

Public Enum CursorTypeEnum
    adOpenUnspecified = -1
    adOpenDynamic = 2
End Enum

Public Enum LockTypeEnum
    adLockUnspecified = -1
    adLockReadOnly = 1
    adLockOptimistic = 3
End Enum

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum CommandTypeEnum
    adCmdText = 1
    adCmdUnknown = 8
End Enum

Public Enum DataTypeEnum
    adEmpty = 0
    adDouble = 5
    adVarChar = 200
    adVarWChar = 202
    adLongVarWChar = 203
End Enum

Public Enum ParameterDirectionEnum
    adParamInput = 1
End Enum

Public Enum RecordTypeEnum
    adSimpleRecord = 0
End Enum

Public Enum SchemaEnum
    adSchemaTables = 20
End Enum

Public Enum StringFormatEnum
    adClipString = 2
End Enum
