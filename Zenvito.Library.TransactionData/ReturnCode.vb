''' <summary>
''' Result of the PayRouter offline file writer's steps (028 OfflineFileWriter).
''' </summary>
Public Enum ReturnCode
    SUCCESS = 0
    FAIL = 1
End Enum
