''' <summary>
''' Gives each project file kind its own XML namespace through module-wide properties. Each returns
''' an XNamespace built from a string, and since XNamespace instances are atomized, names made
''' through these properties compare equal to names built elsewhere from the same string.
''' History_Namespace matches the literal History.vb uses, and publish_Namespace, Story_Namespace,
''' StoryIndex_Namespace and Project_Namespace are the ones the RTF exporter checks when it picks
''' which elements to read.
''' </summary>
Friend Module Namespaces
    Public ReadOnly Property Project_Namespace() As XNamespace
        Get
            Return "http://www.author.com/project"
        End Get
    End Property
    Public ReadOnly Property StoryIndex_Namespace() As XNamespace
        Get
            Return "http://www.author.com/storyindex"
        End Get
    End Property
    Public ReadOnly Property Notes_Namespace() As XNamespace
        Get
            Return "http://www.author.com/notesindex"
        End Get
    End Property
    Public ReadOnly Property RecordsIndex_Namespace() As XNamespace
        Get
            Return "http://www.author.com/recordsindex"
        End Get
    End Property

    Public ReadOnly Property Story_Namespace() As XNamespace
        Get
            Return "http://www.author.com/story"
        End Get
    End Property
    Public ReadOnly Property Record_Namespace() As XNamespace
        Get
            Return "http://www.author.com/record"
        End Get
    End Property

    Public ReadOnly Property publish_Namespace() As XNamespace
        Get
            Return "http://www.author.com/publish"
        End Get
    End Property
    Public ReadOnly Property Property_Namespace() As XNamespace
        Get
            Return "http://www.author.com/property"
        End Get
    End Property
    Public ReadOnly Property Version_Namespace() As XNamespace
        Get
            Return "http://www.author.com/version"
        End Get
    End Property
    Public ReadOnly Property History_Namespace() As XNamespace
        Get
            Return "http://www.author.com/history"
        End Get
    End Property
End Module

''' <summary>
''' Holds eleven integer counters, all zero until set; as a structure it is copied whenever it is
''' assigned or passed by value, so changes to a copy do not reach the original.
''' </summary>
Public Structure NovelStatisticsBackgroundWorkerargs
    Public Property RecordsCount As Integer
    Public Property StoriesCount As Integer
    Public Property BranchStoriesCount As Integer
    Public Property ManuTextCount As Integer
    Public Property VolumeCount As Integer
    Public Property ChapterCount As Integer
    Public Property ChapterTextCount As Integer
    Public Property PublishChapterCount As Integer
    Public Property PublishCount As Integer
    Public Property UnpublishChapterCount As Integer
    Public Property UnpublishCount As Integer
End Structure
