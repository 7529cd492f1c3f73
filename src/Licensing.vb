' Holds licensing and evaluation settings as private shared state in a class that cannot be
' instantiated, and provides a bootstrap helper with a one-time warning dialog and a byte-wise
' character mapping. LicenseState's fields are reachable only through its own private shared
' properties. Bootstrap.MapCharacters turns stored literals into text, both for the three parts of
' ShowStartupWarning's message box and for callers such as Timer.
Imports System.Windows.Forms

Public Enum EvaluationType
    Trial_Days
    Runtime_Minutes
End Enum

Public Class LicenseState
    ''' <summary>
    ''' The private constructor prevents instances, so all state lives in the shared fields and is
    ''' common to the whole application domain.
    ''' </summary>
    Private Sub New()
    End Sub

    'Variables
    Private Shared NSQLicense As Boolean = False
    Private Shared NSQEvaluation_Lock_Enabled As Boolean = False
    Private Shared NSQHardware_Lock_Enabled As Boolean = False
    Private Shared NSQLicense_Lock_Enabled As Boolean = False
    Private Shared NSQEvaluation_Time As Integer = 0
    Private Shared NSQEvaluation_Time_Current As Integer = 0
    Private Shared NSQEvaluation_Type As EvaluationType = EvaluationType.Trial_Days
    ''' <summary>
    ''' Initialized when the type initializer runs, so the default expiration is the load time
    ''' rather than a fixed date.
    ''' </summary>
    Private Shared NSQLicense_Expiration_Date As Date = Date.Now()
    Private Shared NSQKeyValueList As New SortedList

    'Get/Set Functions
    Private Shared Property Licensed() As Boolean
        Get
            Return NSQLicense
        End Get
        Set(ByVal Value As Boolean)
            NSQLicense = Value
        End Set
    End Property
    Private Shared Property Evaluation_Lock_Enabled() As Boolean
        Get
            Return NSQEvaluation_Lock_Enabled
        End Get
        Set(ByVal Value As Boolean)
            NSQEvaluation_Lock_Enabled = Value
        End Set
    End Property
    Private Shared Property Hardware_Lock_Enabled() As Boolean
        Get
            Return NSQHardware_Lock_Enabled
        End Get
        Set(ByVal Value As Boolean)
            NSQHardware_Lock_Enabled = Value
        End Set
    End Property
    Private Shared Property License_Lock_Enabled() As Boolean
        Get
            Return NSQLicense_Lock_Enabled
        End Get
        Set(ByVal Value As Boolean)
            NSQLicense_Lock_Enabled = Value
        End Set
    End Property
    Private Shared Property Evaluation_Time() As Integer
        Get
            Return NSQEvaluation_Time
        End Get
        Set(ByVal Value As Integer)
            NSQEvaluation_Time = Value
        End Set
    End Property
    Private Shared Property Evaluation_Time_Current() As Integer
        Get
            Return NSQEvaluation_Time_Current
        End Get
        Set(ByVal Value As Integer)
            NSQEvaluation_Time_Current = Value
        End Set
    End Property
    Private Shared Property Evaluation_Type() As EvaluationType
        Get
            Return NSQEvaluation_Type
        End Get
        Set(ByVal Value As EvaluationType)
            NSQEvaluation_Type = Value
        End Set
    End Property
    Private Shared Property License_Expiration_Date() As Date
        Get
            Return NSQLicense_Expiration_Date
        End Get
        Set(ByVal Value As Date)
            NSQLicense_Expiration_Date = Value
        End Set
    End Property
    Private Shared Property KeyValueList() As SortedList
        Get
            Return NSQKeyValueList
        End Get
        Set(ByVal Value As SortedList)
            NSQKeyValueList = Value
        End Set
    End Property
End Class

Namespace My
    Friend Class Bootstrap
        ''' <summary>
        ''' This shared flag limits ShowStartupWarning to one dialog per application domain.
        ''' </summary>
        Private Shared warned As Boolean = False

        ''' <summary>
        ''' Declare binds these to aliased exports of ModZ.Dll; the library is loaded on first call,
        ''' so a missing DLL or entry point raises an exception only then.
        ''' </summary>
        Public Declare Sub NativeReset Lib "ModZ.Dll" Alias "PrimeHCV_starter" ()
        Public Declare Function NativeTransform Lib "ModZ.Dll" Alias "WPK_MasterHD" (ByVal value As Byte) As Byte

        'Functions
        Public Shared Sub Initialize()
        End Sub

        Public Shared Sub ShowStartupWarning()
            If Not warned Then
                ' The flag is set before the dialog, so a failing MessageBox.Show, swallowed by
                ' the empty Catch, is not retried later.
                warned = True
                Try
                    MessageBox.Show(MapCharacters("ˆij~ijm‚ƒ|o‚~md‚~wƒk~l") & Environment.NewLine & MapCharacters("~g‚lˆk~‚llo~‚l‚g~j‚ioˆmƒo‚j‚o‚~g‚k ‚~h~ik~’‚w%mˆš|m’!"), MapCharacters("‚j~k}~`m„~ik"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Catch
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Each &amp;= copies the string, so long input costs quadratic time.
        ''' </summary>
        Public Shared Function MapCharacters(ByVal text As String) As String
            Dim s As String = ""
            Dim I As Integer
            For I = 0 To text.Length - 1
                ' Takes the low byte of each UTF-16 code unit and subtracts it from 255: 'A' (65)
                ' gives ChrW(190), and U+0141 (321) keeps only 65 and also gives 190. For codes up
                ' to 255, applying it twice returns the input.
                s &= ChrW(255 - (AscW(text.Chars(I)) And &HFF))
            Next
            Return s
        End Function
    End Class
End Namespace
