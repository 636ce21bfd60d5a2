''' <summary>
''' The action codes sent to the AddUpdateOrDelete procedures as @Action, and the other shared
''' enumerations. 1 adds, 2 updates and 3 deletes; the other codes are the procedures' own.
''' </summary>
Public Class Enums

    Public Enum Actions
        Add = 1
        Insert = 1
        Create = 1
        Edit = 2
        Delete = 3
        Remove = 3
        Undelete = 4
        Inactivate = 5
        DeleteByMAC = 6
        AddMultiple = 7
        SaveData = 8
    End Enum

    Public Enum ActionsEnum
        Add = 1
        Update = 2
        Delete = 3
    End Enum

    Public Enum ActionType
        Add = 1
        Update = 2
        Delete = 3
    End Enum

    Public Enum ABCAction
        Create = 1
        Update = 2
        Delete = 3
        DeletePhysically = 4
    End Enum

    Public Enum AccessLevel
        None = 0
        Read = 1
        Full = 2
    End Enum

    Public Enum ErrorType
        GeneralError = 1
    End Enum

    Public Enum AreaCountType
        Current = 1
        Reserved = 2
    End Enum

End Class
