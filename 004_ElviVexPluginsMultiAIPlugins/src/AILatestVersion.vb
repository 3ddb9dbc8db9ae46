''' <summary>
''' Plain holder for a last-updated value and five version strings, one per named property. Each
''' value is stored and returned as raw text, with no parsing, comparison or validation.
''' </summary>
Public Class AILatestVersion
    ''' <summary>
    ''' The constructor is intentionally empty, so all six backing fields start as Nothing until
    ''' they are assigned. It keeps a public parameterless constructor available.
    ''' </summary>
    Public Sub New()


    End Sub
    ''' <summary>
    ''' The value is kept as a string, not a date, so its format is whatever the caller supplied.
    ''' </summary>
    Public Property LastUpdated As String
        Get
            Return _LastUpdated
        End Get
        Set(value As String)
            _LastUpdated = value
        End Set
    End Property
    Public Property ActiveGuardserver_VMS As String
        Get
            Return _ActiveGuardserver_VMS
        End Get
        Set(value As String)
            _ActiveGuardserver_VMS = value
        End Set
    End Property
    Public Property ActiveGuardserver_ASM300 As String
        Get
            Return _ActiveGuardserver_ASM300
        End Get
        Set(value As String)
            _ActiveGuardserver_ASM300 = value
        End Set
    End Property
    Public Property ASM300plugin_global As String
        Get
            Return _ASM300plugin_global
        End Get
        Set(value As String)
            _ASM300plugin_global = value
        End Set
    End Property
    Public Property ASA100UX As String
        Get
            Return _ASA100UX
        End Get
        Set(value As String)
            _ASA100UX = value
        End Set
    End Property
    Public Property ASE335WUX As String
        Get
            Return _ASE335WUX
        End Get
        Set(value As String)
            _ASE335WUX = value
        End Set
    End Property


    Private _LastUpdated As String

    Private _ActiveGuardserver_VMS As String

    Private _ActiveGuardserver_ASM300 As String

    Private _ASM300plugin_global As String

    Private _ASA100UX As String

    Private _ASE335WUX As String
End Class
