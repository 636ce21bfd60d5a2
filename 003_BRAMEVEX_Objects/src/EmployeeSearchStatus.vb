Public Enum EmployeeSearchStatus
    Both = 0
    Deleted = 1
    NotDeleted = 2
End Enum
