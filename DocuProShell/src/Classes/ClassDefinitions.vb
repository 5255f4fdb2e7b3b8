' Declares sequential-layout copies of the Win32 SECURITY_ATTRIBUTES, STARTUPINFO and
' PROCESS_INFORMATION structures, plus the token-type and impersonation-level enums, so managed
' code can pass them to native process and token calls. The second region holds the enums that
' classify prerequisite checks, registry comparisons and update outcomes. There are no methods
' here, so nothing depends on call order. Every enum member has an explicit value, which keeps the
' integers stable wherever they are stored or compared.
Imports System.Runtime.InteropServices
Imports System.ServiceProcess

Namespace Classes

#Region " Win32 Imports "

    ''' <summary>
    ''' Sequential layout keeps the fields in declared order so the native side reads each one where
    ''' it expects it; by Win32 convention nLength carries the structure's byte size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Structure SECURITY_ATTRIBUTES
        Public nLength As UInteger
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Boolean
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure STARTUPINFO
        Public cb As UInteger
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As UInteger
        Public dwY As UInteger
        Public dwXSize As UInteger
        Public dwYSize As UInteger
        Public dwXCountChars As UInteger
        Public dwYCountChars As UInteger
        Public dwFillAttribute As UInteger
        Public dwFlags As UInteger
        Public wShowWindow As Short
        Public cbReserved2 As Short
        Public lpReserved2 As IntPtr
        Public hStdInput As IntPtr
        Public hStdOutput As IntPtr
        Public hStdError As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Structure PROCESS_INFORMATION
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public dwProcessId As UInteger
        Public dwThreadId As UInteger
    End Structure

    ''' <summary>
    ''' Numbering starts at 1 as in Win32, so the default value 0 is not a member of this enum.
    ''' </summary>
    Enum TOKEN_TYPE As Integer
        TokenPrimary = 1
        TokenImpersonation = 2
    End Enum

    Enum SECURITY_IMPERSONATION_LEVEL As Integer
        SecurityAnonymous = 0
        SecurityIdentification = 1
        SecurityImpersonation = 2
        SecurityDelegation = 3
    End Enum

#End Region

#Region " Document Pro Installer Imports "
    
    Public Enum PreRequisiteExistenceCheckType As Integer
        RegistryKey = 0
        File = 1
        RegistrySubKeyValue = 2
        Font = 3
    End Enum

    Public Enum PreRequisiteChoice As Integer
        Installer = 0
        Font = 1
    End Enum

    Public Enum PreRequisiteRegistrySubkeyCompareDataType As Integer
        Numeric = 0
        [String] = 1
    End Enum

    Public Enum PreRequisiteRegistrySubkeyCompareOperator As Integer
        LessThan = 0
        LessThanOrEqualTo = 1
        [Equal] = 2
        GreaterThanOrEqualTo = 3
        GreaterThan = 4
        NotEqual = 5
    End Enum

    Public Enum DocumentProUpdateCompletedStatus As Integer
        IsComplete = 0
        IsUpdated = 1
        IsError = 2
        IsWarning = 3
    End Enum

    
#End Region

End Namespace
