Namespace SyveLor
''' <summary>
''' A site's totals entry. Only the unused locals of dctSites.UpdateVisitDetail and
''' UpdateVisitDetailForChat name this type; no job reads or writes one, so it holds no members.
''' </summary>
Public Class clsTotalsItem
End Class
End Namespace
