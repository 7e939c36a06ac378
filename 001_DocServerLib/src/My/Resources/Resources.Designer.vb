Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DocServerLib.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property msgDocServerInvalidWatchLogDir() As String
            Get
                Return ResourceManager.GetString("msgDocServerInvalidWatchLogDir", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgDocServerStart() As String
            Get
                Return ResourceManager.GetString("msgDocServerStart", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgJobClearError() As String
            Get
                Return ResourceManager.GetString("msgJobClearError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgJobEnqued() As String
            Get
                Return ResourceManager.GetString("msgJobEnqued", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgJobError() As String
            Get
                Return ResourceManager.GetString("msgJobError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgJobLogError() As String
            Get
                Return ResourceManager.GetString("msgJobLogError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgJobReadError() As String
            Get
                Return ResourceManager.GetString("msgJobReadError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgJobWorkingFileLogError() As String
            Get
                Return ResourceManager.GetString("msgJobWorkingFileLogError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgRightsErrInWatchOrLogDir() As String
            Get
                Return ResourceManager.GetString("msgRightsErrInWatchOrLogDir", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgWatchOrLogDirNotFound() As String
            Get
                Return ResourceManager.GetString("msgWatchOrLogDirNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgWatchThreadError() As String
            Get
                Return ResourceManager.GetString("msgWatchThreadError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgWatchThreadStop() As String
            Get
                Return ResourceManager.GetString("msgWatchThreadStop", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgWatchThreadUnknownAbort() As String
            Get
                Return ResourceManager.GetString("msgWatchThreadUnknownAbort", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgWorkerThreadError() As String
            Get
                Return ResourceManager.GetString("msgWorkerThreadError", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgWorkerThreadStop() As String
            Get
                Return ResourceManager.GetString("msgWorkerThreadStop", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property msgWorkerThreadUnknownAbort() As String
            Get
                Return ResourceManager.GetString("msgWorkerThreadUnknownAbort", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
