' Pairs a display name with a decimal key. Both constructors and the two properties read and write
' the same two private fields, and ItemData exposes the key.
Namespace BELVIFEN
Public Class clsComboBox
    Private sName As String = ""
    Private iID As Decimal = 0
    Public Sub New()

    End Sub
    Public Sub New(ByVal Name As String, ByVal ID As Decimal)
        sName = Name
        iID = ID
    End Sub
    Public Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property
    Public Property ItemData() As Decimal
        Get
            Return iID
        End Get

        Set(ByVal Value As Decimal)
            iID = Value
        End Set
    End Property
    ''' <summary>
    ''' List controls display an item's ToString, so an item shows only its name while code reads
    ''' the key through ItemData.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return sName
    End Function
End Class
End Namespace
