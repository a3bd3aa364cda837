''' <summary>
''' Base of the typed tables of RFC rows: the rows are kept in the List of CollectionBase.
''' </summary>
<Serializable()> Public Class BExTable
   Inherits CollectionBase
End Class
