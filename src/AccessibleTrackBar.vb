''' <summary>
''' Classe ereditata per rendere il TrackBar screen reader friendly
''' </summary>
Public Class AccessibleTrackBar
    Inherits TrackBar

    ''' <summary>
    ''' Empty by default, so the inherited accessible name is used until a custom one is set.
    ''' </summary>
    Private _customAccessibleName As String = ""

    ''' <summary>
    ''' Nome accessibile personalizzabile per screen reader
    ''' </summary>
    Public Property CustomAccessibleName As String
        Get
            Return _customAccessibleName
        End Get
        Set(value As String)
            _customAccessibleName = value
        End Set
    End Property

    ''' <summary>
    ''' Override del metodo per creare AccessibilityObject personalizzato
    ''' </summary>
    Protected Overrides Function CreateAccessibilityInstance() As System.Windows.Forms.AccessibleObject
        ' WinForms calls this when AccessibilityObject is first requested, so screen readers
        ' always get the custom object below.
        Return New CustomTrackBarAccessibleObject(Me)
    End Function

    ''' <summary>
    ''' AccessibleObject personalizzato per migliorare Screen Reader support
    ''' </summary>
    Private Class CustomTrackBarAccessibleObject
        Inherits System.Windows.Forms.Control.ControlAccessibleObject

        Private ReadOnly _owner As AccessibleTrackBar

        Public Sub New(owner As AccessibleTrackBar)
            MyBase.New(owner)
            ' The owner is kept so that CustomAccessibleName is read on every query, and later
            ' changes take effect without recreating this object.
            _owner = owner
        End Sub

        ''' <summary>
        ''' Nome accessibile che verrà letto dagli screen reader
        ''' Usa CustomAccessibleName se impostato, altrimenti il nome ereditato
        ''' </summary>
        Public Overrides Property Name As String
            Get
                ' Nothing and empty both fall back to the inherited name.
                Return If(Not String.IsNullOrEmpty(_owner.CustomAccessibleName),
                         _owner.CustomAccessibleName,
                         MyBase.Name)
            End Get
            Set(value As String)
                ' Il nome è gestito tramite CustomAccessibleName
            End Set
        End Property

        ''' <summary>
        ''' Valore del TrackBar - non presentiamo il numero puro
        ''' </summary>
        Public Overrides Property Value As String
            Get
                ' An empty value keeps screen readers from reading the raw numeric position.
                Return String.Empty
            End Get
            Set(value As String)
                ' Il valore non è settabile
            End Set
        End Property

        ''' <summary>
        ''' Ruolo accessibile - indica che è uno slider/range control
        ''' </summary>
        Public Overrides ReadOnly Property Role As System.Windows.Forms.AccessibleRole
            Get
                ' Always reported as a slider, whatever the base class would report.
                Return System.Windows.Forms.AccessibleRole.Slider
            End Get
        End Property
    End Class
End Class
