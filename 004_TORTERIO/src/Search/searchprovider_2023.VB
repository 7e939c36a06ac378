Namespace Search
#Region "Delegate for RelativeSearch Expressions"
#End Region
#Region "SearchProvider Declarations"
#End Region
End Namespace
