Namespace C1.Web.MiviToBase

    ''' <summary>
    ''' Keyed values of a map area ("#TEXT", "#XVAL", "#ISERIES"...) that getString puts in place of
    ''' their keys.
    ''' </summary>
    Friend Class TextLookup
        Private _values As New System.Collections.Generic.Dictionary(Of String, Object)

        Default Public Property Item(ByVal key As String) As Object
            Get
                Dim value As Object = Nothing
                _values.TryGetValue(key, value)
                Return value
            End Get
            Set(ByVal value As Object)
                _values(key) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns text with each key replaced by its value's text; keys never set stay as typed.
        ''' </summary>
        Public Function getString(ByVal text As String) As String
            Dim result As String = text
            For Each pair As System.Collections.Generic.KeyValuePair(Of String, Object) In _values
                result = result.Replace(pair.Key, Convert.ToString(pair.Value))
            Next
            Return result
        End Function
    End Class

End Namespace
