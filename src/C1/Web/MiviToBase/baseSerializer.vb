Imports System.ComponentModel

Namespace C1.Web.MiviToBase
    ''' <summary>
    ''' Abstract base holding one string Value; only derived classes can be instantiated.
    ''' </summary>
    Public MustInherit Class baseSerializer
        ''' <summary>
        ''' Starts empty rather than Nothing, so Value reads as an empty string until assigned.
        ''' </summary>
        Private _value As String = String.Empty

        ' Default constructor
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Hidden from IntelliSense and property grids, though code can still read and write it.
        ''' </summary>
        <EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never), _
        Browsable(False)> _
        Public Property Value() As String
            Get
                Return _value
            End Get
            Set(ByVal Value As String)
                _value = Value
            End Set
        End Property
    End Class

End Namespace
