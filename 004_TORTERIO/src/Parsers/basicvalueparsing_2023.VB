Namespace Parsers
#Region "PARSER"
#End Region
End Namespace
