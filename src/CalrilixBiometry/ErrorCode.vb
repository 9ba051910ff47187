''' <summary>
''' Result codes a device stores in a TemplateContainer; 0, the Integer default, means SUCCEED.
''' </summary>
Public Enum ErrorCode As Integer
    SUCCEED = 0
    FAILED = 1
    DEVICE_ERROR = 2
    INVALID_USER = 3
End Enum
