''' <summary>
''' Wraps one text line of the file; CollectionDFQLine is a list of these, built empty or from
''' another collection.
''' </summary>
<Serializable()> _
Public Class ClassDFQ
    Public Overridable Property Line As String

End Class

<Serializable()> _
Public Class CollectionDFQLine
    Inherits List(Of ClassDFQ)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal LineCollection As ICollection(Of ClassDFQ))
        MyBase.New(LineCollection)
    End Sub
End Class
