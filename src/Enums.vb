' Option sets for upload purposes, file tools, run statuses, message roles and clear-text versus
' JSON processing.
Imports Newtonsoft.Json

Public Enum UploadPurposes
    vision
    assistants
    batch
End Enum

Public Enum EFileTools
    code_interpreter
    file_search
End Enum

Public Enum ThreadRunStatus
    running
    completed
    failed
End Enum

Public Enum MessageRoles
    user
    assistant
    system
End Enum

Public Enum AIProcessingOption
    ClearText
    JSON
End Enum
