Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  Une classe de ressource fortement typée destinée, entre autres, à la consultation des chaînes localisées.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Retourne l'instance ResourceManager mise en cache utilisée par cette classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SyveLor.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Remplace la propriété CurrentUICulture du thread actuel pour toutes
        '''  les recherches de ressources à l'aide de cette classe de ressource fortement typée.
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
        
        Friend ReadOnly Property badwords_stemmed() As String
            Get
                Return ResourceManager.GetString("badwords_stemmed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ChatTranscriptTemplateDefault() As String
            Get
                Return ResourceManager.GetString("ChatTranscriptTemplateDefault", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property common_words() As String
            Get
                Return ResourceManager.GetString("common_words", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property contractions() As String
            Get
                Return ResourceManager.GetString("contractions", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property negative_strong() As String
            Get
                Return ResourceManager.GetString("negative_strong", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property negative_strong_stemmed() As String
            Get
                Return ResourceManager.GetString("negative_strong_stemmed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property negative_weak() As String
            Get
                Return ResourceManager.GetString("negative_weak", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property negative_weak_stemmed() As String
            Get
                Return ResourceManager.GetString("negative_weak_stemmed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property positive_strong() As String
            Get
                Return ResourceManager.GetString("positive_strong", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property positive_strong_stemmed() As String
            Get
                Return ResourceManager.GetString("positive_strong_stemmed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property positive_weak() As String
            Get
                Return ResourceManager.GetString("positive_weak", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property positive_weak_stemmed() As String
            Get
                Return ResourceManager.GetString("positive_weak_stemmed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SentimentResultsTemplate() As String
            Get
                Return ResourceManager.GetString("SentimentResultsTemplate", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
