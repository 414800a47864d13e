' Win32 predefined registry root keys as Integer values.
#Region "Imports"
#End Region

Friend Enum RootKeys As Integer
    [int] = 0
    ''' <summary>
    ''' Negative because the Win32 handle values exceed Integer's positive range.
    ''' </summary>
    ClassesRoot = -2147483648 'HKEY_CLASSES_ROOT
    CurrentUser = -2147483647 'HKEY_CURRENT_USER
    LocalMachine = -2147483646 'HKEY_LOCAL_MACHINE
    Users = -2147483645 'HKEY_USERS
End Enum
