''' <summary>
''' Holds the service's shared state as module-level fields: settings read from the registry key
''' when the module is first used, the values of the email profile being imported, the details of
''' the current mail, and service state. Each import routine, such as EWS.Download, fills the
''' per-mail fields for every message and resets some of them afterwards. Because every field is
''' shared, two imports running at once would overwrite each other's values.
''' </summary>
Module Globals

    ' Settings of the service, read once from the registry
    Public Const RegistryKey As String = "HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration"
    ''' <summary>
    ''' A value read with Nothing as its default comes out as Nothing when it is absent from the
    ''' registry, and Visual Basic string comparisons treat that as an empty string.
    ''' </summary>
    Public WorkingFolder As String = My.Computer.Registry.GetValue(RegistryKey, "WorkingFolder", Nothing)
    Public LogPath As String = My.Computer.Registry.GetValue(RegistryKey, "LogPath", "")
    Public LoggingToFile As String = My.Computer.Registry.GetValue(RegistryKey, "LoggingToFile", Nothing)
    Public LoggingForemail As String = My.Computer.Registry.GetValue(RegistryKey, "LoggingForemail", Nothing)
    ''' <summary>
    ''' Non-string fields are converted when the module is initialized. A registry value that cannot
    ''' be converted, such as text in eMailSyncTime, makes that initialization throw on first use of
    ''' the module.
    ''' </summary>
    Public eMailSyncTime As Integer = My.Computer.Registry.GetValue(RegistryKey, "eMailSyncTime", 60000)
    Public ImportBetweenEmail As String = My.Computer.Registry.GetValue(RegistryKey, "ImportBetweenEmail", Nothing)
    ''' <summary>
    ''' An absent value converts Nothing to the default Date, midnight of 1 January of year 1.
    ''' </summary>
    Public ImportBetweenStartEmail As Date = My.Computer.Registry.GetValue(RegistryKey, "ImportBetweenStartEmail", Nothing)
    Public ImportBetweenEndEmail As Date = My.Computer.Registry.GetValue(RegistryKey, "ImportBetweenEndEmail", Nothing)
    Public MailIndex As String = My.Computer.Registry.GetValue(RegistryKey, "MailIndex", Nothing)
    Public BackUpeMailPath As String = My.Computer.Registry.GetValue(RegistryKey, "BackUpeMailPath", Nothing)
    Public BackUpeMailDeleteAfter As String = My.Computer.Registry.GetValue(RegistryKey, "BackUpeMailDeleteAfter", "0")
    Public SaveUnknownAttachment As String = My.Computer.Registry.GetValue(RegistryKey, "SaveUnknownAttachment", Nothing)
    Public SaveUnknownAttachmentPath As String = My.Computer.Registry.GetValue(RegistryKey, "SaveUnknownAttachmentPath", Nothing)
    Public emailErrorFolder As String = My.Computer.Registry.GetValue(RegistryKey, "emailErrorFolder", Nothing)
    Public emailFileName As String = My.Computer.Registry.GetValue(RegistryKey, "emailFileName", Nothing)
    Public DelChar As String = My.Computer.Registry.GetValue(RegistryKey, "DelChar", "")
    Public AcceptSelfSigned As String = My.Computer.Registry.GetValue(RegistryKey, "AcceptSelfSigned", Nothing)
    Public EnableAutoReply As String = My.Computer.Registry.GetValue(RegistryKey, "EnableAutoReply", Nothing)
    Public AutoReplySuccess As Boolean = My.Computer.Registry.GetValue(RegistryKey, "AutoReplySuccess", False)
    Public AutoReplyFailure As Boolean = My.Computer.Registry.GetValue(RegistryKey, "AutoReplyFailure", False)
    Public OutgoingSMTPsrv As String = My.Computer.Registry.GetValue(RegistryKey, "OutgoingSMTPsrv", Nothing)
    Public OutgoingSMTPport As String = My.Computer.Registry.GetValue(RegistryKey, "OutgoingSMTPport", Nothing)
    Public OutgoingSMTPusername As String = My.Computer.Registry.GetValue(RegistryKey, "OutgoingSMTPusername", Nothing)
    Public OutgoingSMTPpassword As String = My.Computer.Registry.GetValue(RegistryKey, "OutgoingSMTPpassword", Nothing)
    Public OutgoingSMTPencryption As String = My.Computer.Registry.GetValue(RegistryKey, "OutgoingSMTPencryption", Nothing)
    Public OutgoingSMTPfromAddress As String = My.Computer.Registry.GetValue(RegistryKey, "OutgoingSMTPfromAddress", Nothing)
    Public AuthenticationYESNO As String = My.Computer.Registry.GetValue(RegistryKey, "AuthenticationYESNO", Nothing)
    Public GraphAuthorityFormat As String = My.Computer.Registry.GetValue(RegistryKey, "GraphAuthorityFormat", "https://login.microsoftonline.com/{0}")

    ' Event log of the service
    Public sLog As String = "Application"
    Public sMachine As String = "."
    Public sSource As String = "Autoimport - email"

    ' Values of the email profile in Batch.mdb that is imported now
    Public eMailServer As String
    Public eMailType As String
    Public eMailPort As Integer
    Public eMailUsername As String
    Public eMailPassword As String
    Public eMailAttachmentPath As String
    ''' <summary>
    ''' EWS.Download tests whether this string contains the upper-cased three-letter extension, so
    ''' entries must be upper case to match.
    ''' </summary>
    Public eMailattachmentFile As String
    Public eMailSSLonoff As Boolean
    Public emailProfileName As String
    Public InboxFolder As String
    Public eMailfilter As String
    ''' <summary>
    ''' True moves each processed mail to emailMoveToFolderID; False hard-deletes it.
    ''' </summary>
    Public emailDeleteMove As Boolean
    Public emailDeleteMoveBox As String
    ''' <summary>
    ''' EWS.Download compares this literally with "", "Attachments only" and the two "email and
    ''' attachments in one file" options.
    ''' </summary>
    Public DownloadOption As String
    Public UseSharedMailbox As Boolean
    Public SharedMailboxEmail As String
    Public eMailDelOldBackupFiles As Boolean
    Public eMailDelOldBackupDays As Integer
    ''' <summary>
    ''' Empty means the well-known inbox of the chosen mailbox.
    ''' </summary>
    Public InboxFolderID As String
    Public emailMoveToFolderID As String

    ' Values of the email that is imported now
    Public MailUID As String
    Public TMPUIDfolder As String
    Public OutgoingSMTPtoAddress As String
    Public OutgoingSMTPsubject As String
    Public OutgoingSMTPbody As String
    Public OutgoingSMTPsentdate As String
    Public MailtoAddress As String
    ''' <summary>
    ''' Becomes "1" once the current mail has an accepted attachment; EWS.Download resets it to "0"
    ''' after every mail.
    ''' </summary>
    Public SuccessMail As String = "0"
    Public AttacmentFileCount As Integer
    Public BodyTEXTchoise As String
    Public Const AttachmentFileStatusOK As String = "Imported"
    Public Const AttachmentFileStatusNG As String = "Not imported"

    ' State of the service
    Public CheckStartOK As String = "1"
    Public ReadyForNextRow As String
    Public DelBackupFilesDateTime As Date
    Public ConnectionString As String
    Public GraphServiceClient As Microsoft.Graph.GraphServiceClient

End Module
