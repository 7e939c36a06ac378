Namespace DynamicCompileAndRun
Public Enum LanguageType
    CSharp
    VB
End Enum
End Namespace
