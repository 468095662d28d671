Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class SQL

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GarneRio.SQL", GetType(SQL).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property FlagTrackReferenceDeleted() As String
            Get
                Return ResourceManager.GetString("FlagTrackReferenceDeleted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetAllDocumentsIM() As String
            Get
                Return ResourceManager.GetString("GetAllDocumentsIM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetEvlavelIndex() As String
            Get
                Return ResourceManager.GetString("GetEvlavelIndex", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetNextTracksForReindex() As String
            Get
                Return ResourceManager.GetString("GetNextTracksForReindex", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetSearchDocumentsIM() As String
            Get
                Return ResourceManager.GetString("GetSearchDocumentsIM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetUnhashedMessages() As String
            Get
                Return ResourceManager.GetString("GetUnhashedMessages", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HasDiaryFullTextIndex() As String
            Get
                Return ResourceManager.GetString("HasDiaryFullTextIndex", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RebuildRequested() As String
            Get
                Return ResourceManager.GetString("RebuildRequested", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SaveDATHash() As String
            Get
                Return ResourceManager.GetString("SaveDATHash", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetReindexingFlag() As String
            Get
                Return ResourceManager.GetString("SetReindexingFlag", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetReindexingRowDeleted() As String
            Get
                Return ResourceManager.GetString("SetReindexingRowDeleted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetReindexingRowError() As String
            Get
                Return ResourceManager.GetString("SetReindexingRowError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SetReindexingRowIndexed() As String
            Get
                Return ResourceManager.GetString("SetReindexingRowIndexed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UpdateTrackForReindex() As String
            Get
                Return ResourceManager.GetString("UpdateTrackForReindex", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
