Imports Microsoft
Imports Microsoft.Win32
''' <summary>
''' Wrappers over Microsoft.Win32.Registry. Every method reports failure as False instead of
''' throwing.
''' </summary>
Public Class Reg
    'Invoke GetAllSubKeys to get an array of all the Key names "SubKey" contains
    'You can use the returned arrey to read the different Subkeys

    ' IDs for standard registry hKeys.
    Public Shared ReadOnly Property HKeyLocalMachine() As RegistryKey
        Get
            Return Registry.LocalMachine
        End Get
    End Property
    Public Shared ReadOnly Property HkeyClassesRoot() As RegistryKey
        Get
            Return Registry.ClassesRoot
        End Get
    End Property
    Public Shared ReadOnly Property HKeyCurrentUser() As RegistryKey
        Get
            Return Registry.CurrentUser
        End Get
    End Property
    Public Shared ReadOnly Property HKeyUsers() As RegistryKey
        Get
            Return Registry.Users
        End Get
    End Property
    Public Shared ReadOnly Property HKeyCurrentConfig() As RegistryKey
        Get
            Return Registry.CurrentConfig
        End Get
    End Property
    ''' <summary>
    ''' Returns the performance-data hive, whatever the property name suggests.
    ''' </summary>
    Public Shared ReadOnly Property HKeyDynData() As RegistryKey
        Get
            Return Registry.PerformanceData
        End Get
    End Property
    Public Shared Function WriteValue(ByVal ParentKey As RegistryKey, ByVal SubKey As String, ByVal ValueName As String,
                               ByVal Value As Object) As Boolean
        'Invoke WriteValue to write or overwrite a Value and a SubKey 
        ' if the SubKey does not exist
        Try

            ' Opens the key writable; CreateSubKey builds every missing level of the path.
            ' SetValue picks the stored kind from the runtime type of Value.
            Dim oKeySection As RegistryKey = ParentKey.OpenSubKey(SubKey, True)
            If Not oKeySection Is Nothing Then
            Else
                oKeySection = ParentKey.CreateSubKey(SubKey)
            End If
            oKeySection.SetValue(ValueName, Value)
            oKeySection.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function ReadValue(ByVal ParentKey As RegistryKey, ByVal SubKey As String, ByVal ValueName As String,
                              ByRef Value As Object) As Boolean
        'Invoke ReadValue to read a Value
        Try
            ' Opened writable even though it only reads, so it needs write access. A missing key
            ' and denied access both give False. A missing value still gives True, with Value set
            ' to Nothing.
            Using oKeySection As RegistryKey = ParentKey.OpenSubKey(SubKey, True)
                If oKeySection Is Nothing Then
                    Throw New Exception("La Key del registro no existe")
                End If
                Value = oKeySection.GetValue(ValueName)
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function DeleteValue(ByVal ParentKey As RegistryKey, ByVal SubKey As String, ByVal ValueName As String) As Boolean
        'Invoke DeleteValue to Delete a Value
        Try

            ' A missing key gives False; a missing value makes DeleteValue throw, which also ends
            ' as False.
            Using oKeySection As RegistryKey = ParentKey.OpenSubKey(SubKey, True)
                If oKeySection Is Nothing = False Then
                    oKeySection.DeleteValue(ValueName)
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function DeleteSubKey(ByVal ParentKey As RegistryKey, ByVal SubKey As String) As Boolean
        'Invoke DeleteSubKey to Delete all the Key and its values under"SubKey" (it won't work if KeyName has SubKeys)
        Try
            ' With False passed, a missing subkey is not an error and gives True. A key that still
            ' has child keys throws, giving False.
            ParentKey.DeleteSubKey(SubKey, False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function CreateSubKey(ByVal ParentKey As RegistryKey, ByVal SubKey As String) As Boolean
        'CreateSubKey
        Try
            ' CreateSubKey also opens an existing key, so True whether or not it already existed.
            ParentKey.CreateSubKey(SubKey).Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Shared Function GetAllSubKeys(ByVal ParentKey As RegistryKey, ByVal SubKey As String, ByRef strSubKeys() As String) As Boolean
        'Invoke GetAllSubKeys to read all the Key names under "SubKey"
        Try

            ' Opened read-only. On False, strSubKeys is left as the caller passed it.
            Using oKeySection As RegistryKey = ParentKey.OpenSubKey(SubKey)

                If Not oKeySection Is Nothing Then
                    strSubKeys = oKeySection.GetSubKeyNames
                    Return True
                Else
                    Return False
                End If
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
