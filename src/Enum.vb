''' <summary>
''' 文本记法
''' Values are explicit and not in declaration order, so each format is identified by its
''' number, not its position.
''' </summary>
Public Enum RtfFormat
    ''' <summary>
    ''' 标题
    ''' </summary>
    Titel = 0
    ''' <summary>
    ''' 卷标题
    ''' </summary>
    ScendTitel = 2
    CenterTitel = 4
    ''' <summary>
    ''' 正文
    ''' </summary>
    Text = 1
    ''' <summary>
    ''' 小标题
    ''' </summary>
    GroupTitel = 3


    ''' <summary>
    ''' 加粗
    ''' </summary>
    Bolid = 5


End Enum
''' <summary>
''' 打开结果:既成功，工程文件未指定，文件不受支持，不存在，工程格式错误，文件锁定，文件损坏，不是一个工程
''' </summary>
Public Enum OpenState As Byte
    ''' <summary>
    ''' Succeed is 0, so an unassigned OpenState reads as success.
    ''' </summary>
    Succeed = 0
    NotNeedFileEx = 1
    NotProjectFile = 2
    NotExistFilePathOrDir = 3
    NotProjectPath = 4
    IsLock = 5
    ProjectFileError = 6
    NotProject = 7
    VersionError = 8
    HaveOpenAnProject = 9
    OpenFalse = 10
    IndexError = 11

End Enum
''' <summary>
''' 文本状态:保存，不保存，询问用户
''' </summary>
Public Enum SaveState As Byte
    ''' <summary>
    ''' Save is 0, the value of an unassigned SaveState.
    ''' </summary>
    Save = 0
    NoSave = 1
    AskUser = 2
End Enum
''' <summary>
''' Members have no explicit values, so Int is 0, Ch_No 1 and Ch_Sh 2. Inserting or reordering
''' members shifts these numbers, and Int is the value of an unset field.
''' </summary>
Public Enum PublishChapterFormate As Integer


    ''' <summary>
    ''' 章节名-章节序号-内容
    ''' </summary>
    Int

    ''' <summary>
    ''' 章节名- 序号（中文）- 内容
    ''' </summary>
    Ch_No

    ''' <summary>
    ''' 卷序号（中文）-卷标-章节序号（中文）-内容
    ''' </summary>
    Ch_Sh
End Enum


''' <summary>
''' 编辑器所编辑信息类型
''' </summary>
Public Enum StoryEditEditStates As Integer


    ''' <summary>
    ''' 基础信息
    ''' </summary>
    Infomation = 0
    ''' <summary>
    ''' 解释
    ''' </summary>
    manu = 1
    ''' <summary>
    ''' 摘要
    ''' </summary>
    summ = 2


    ''' <summary>
    ''' 属性
    ''' </summary>
    propertis = 3
End Enum
''' <summary>
''' RTF文本类型：故事情节，出版稿，分卷文本
''' </summary>
Public Enum RTFType As Integer

    ''' <summary>
    ''' 故事情节
    ''' </summary>
    StoryLine = 1
    ''' <summary>
    ''' 出版稿
    ''' </summary>
    PublishChapter = 2
    ''' <summary>
    ''' 分卷
    ''' </summary>
    VolumeChapter = 3
End Enum
