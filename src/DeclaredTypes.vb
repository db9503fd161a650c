' The declared-only types: MainModule declares fields of these types and no line of this code uses a
' member of any of them, so each is an empty class. The forms and classes behind them are not in this code.

Public Class Dialog
    Inherits Form
End Class

Public Class Dialog1
    Inherits Form
End Class

Public Class Dialog2
    Inherits Form
End Class

Public Class frmStartSMS
    Inherits Form
End Class

Public Class frmDetectDevices
    Inherits Form
End Class

Public Class frmContact
    Inherits Form
End Class

Public Class frmGroup
    Inherits Form
End Class

Public Class frmCompose
    Inherits Form
End Class

Public Class frmFormats
    Inherits Form
End Class

Public Class frmFileFormats
    Inherits Form
End Class

Public Class frmInbox
    Inherits Form
End Class

Public Class frmOutbox
    Inherits Form
End Class

Public Class frmSent
    Inherits Form
End Class

Public Class frmFailure
    Inherits Form
End Class

Public Class frmSchedule
    Inherits Form
End Class

Public Class frmReadFromWeb
    Inherits Form
End Class

Public Class frmInboxToDirectory
    Inherits Form
End Class

Public Class frmAllowed
    Inherits Form
End Class

Public Class frmAllowedSetting
    Inherits Form
End Class

Public Class frmNotAllowed
    Inherits Form
End Class

Public Class frmTemplate
    Inherits Form
End Class

Public Class frmKeyword
    Inherits Form
End Class

Public Class frmStudentKeyword
    Inherits Form
End Class

Public Class frmAutoreply
    Inherits Form
End Class

Public Class frmAutoReplySettings
    Inherits Form
End Class

Public Class frmCheckBalance
    Inherits Form
End Class

Public Class frmForward
    Inherits Form
End Class

Public Class frmKeywordForwarder
    Inherits Form
End Class

Public Class frmForwardAllowedSetting
    Inherits Form
End Class

Public Class frmForwardAllowed
    Inherits Form
End Class

Public Class frmForwardNotAllowed
    Inherits Form
End Class

Public Class frmSubScribeSettings
    Inherits Form
End Class

Public Class frmSubCategory
    Inherits Form
End Class

Public Class frmSubCategoryInfo
    Inherits Form
End Class

Public Class frmSubCompose
    Inherits Form
End Class

Public Class frmSettings
    Inherits Form
End Class

Public Class frmSettings1
    Inherits Form
End Class

Public Class frmOutboxDirectory
    Inherits Form
End Class

Public Class frmPortSetting
    Inherits Form
End Class

Public Class frmDeleteFromSIM
    Inherits Form
End Class

Public Class frmIMEIDetail
    Inherits Form
End Class

Public Class frmInitModem
    Inherits Form
End Class

Public Class frmHttpSettings
    Inherits Form
End Class

Public Class frmUserManagement
    Inherits Form
End Class

Public Class frmNotAllowedMessage
    Inherits Form
End Class

Public Class frmSqlConnection
    Inherits Form
End Class

Public Class frmSimCardMap
    Inherits Form
End Class

Public Class frmAboutUs1
    Inherits Form
End Class

Public Class AutoReply
End Class

Public Class WebRead
End Class

Public Class ScheduleThread
End Class

Public Class ReadInbox
End Class

Public Class DirOutboxClass
End Class

Public Class InboxToDirectory
End Class

Public Class PDUdecoder
End Class

Public Class SMSClass
End Class
