''' <summary>
''' The action codes that the DAL sends to the AddUpdateOrDelete procedures as @Action, under the
''' names the entity layer gives them: 1 adds, 2 updates, 3 deletes.
''' </summary>
Public Enum enumAction
    Add = 1
    Update = 2
    Delete = 3
End Enum

Public Enum ActionType
    Insert = 1
    Update = 2
    Delete = 3
End Enum

Public Enum EnumDBAction
    Add = 1
    Update = 2
    Delete = 3
End Enum

Public Enum ActionMode
    Add = 1
    Edit = 2
    Delete = 3
End Enum

Public Class BaseObject
    Public Enum ActionType
        AddValue = 1
        UpdateValue = 2
        DeleteValue = 3
    End Enum
End Class

Public Class Common
    Public Enum Action
        Insert = 1
        Update = 2
        Delete = 3
    End Enum
End Class

Public Class SharedEnums
    Public Enum ModelAction
        Insert = 1
        Update = 2
        Delete = 3
    End Enum
End Class

Public Class Config
    ''' <summary>The device types of syst.Devices (DeviceTypeID).</summary>
    Public Enum DeviceType
        Workstation = 1
        KioskWorkstation = 2
        MobileWorkstation = 3
    End Enum
End Class
