' Defines four data classes that carry canned responses, uploaded documents, chat search results
' and skill records between this program and an XML web service. Each class is a set of private
' backing fields exposed through public read/write properties with no validation, so the
' XmlSerializer can build instances from response XML and write them into request XML. The classes
' share no state and never call one another; they share only the XML namespace declared on each
' type. Callers may fill or read the properties in any order, and whatever the service sends or
' omits lands in them unchanged.
Option Strict On
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace SyveLor.CannedResponsesWebServices
    
    ''' <summary>
    ''' Canned response record. Serializable lets the runtime copy its private fields,
    ''' DebuggerStepThrough makes the debugger skip its one-line accessors, and DesignerCategory
    ''' "code" keeps Visual Studio from opening it in a designer. XmlType binds the type to the
    ''' service's XML namespace, and changing it would make the serializer ignore elements the
    ''' service sends in that namespace.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.livechat-vendor.example/webservices/kb/")>  _
    Public Class clsCannedInfo
        
        ''' <summary>
        ''' Integer fields start at 0, so a record read from XML that lacks this element cannot be
        ''' told apart from one whose ID really is 0.
        ''' </summary>
        Private cannedIDField As Integer
        
        ''' <summary>
        ''' Held as a single String rather than a list; any separator format inside it is left to
        ''' callers and is not parsed here.
        ''' </summary>
        Private siteKeysField As String
        
        ''' <summary>
        ''' Refers to another canned record only by number; nothing here checks that such a record
        ''' exists or that following parents never loops.
        ''' </summary>
        Private parentCannedIDField As Integer
        
        Private contentField As String
        
        Private attachmentsField As String
        
        Private createdByUserField As String
        
        ''' <summary>
        ''' A Date field defaults to Date.MinValue, which is what Dated reads back when the value
        ''' was never set or the element was absent.
        ''' </summary>
        Private datedField As Date
        
        Private keywordsField As String
        
        ''' <summary>
        ''' SkillID is a single Integer here, while clsChatSearchResult keeps skill IDs packed in a
        ''' String, so values must be converted when moving between them.
        ''' </summary>
        Private skillIDField As Integer
        
        Private subjectField As String
        
        ''' <summary>
        ''' The accessors hold no logic: the getter returns the backing field and the setter stores
        ''' whatever comes in, so range and consistency checks belong to the caller. The serializer
        ''' writes properties in declaration order, so moving one changes the element order on the
        ''' wire.
        ''' </summary>
        Public Property CannedID() As Integer
            Get
                Return Me.cannedIDField
            End Get
            Set
                Me.cannedIDField = value
            End Set
        End Property
        
        Public Property SiteKeys() As String
            Get
                Return Me.siteKeysField
            End Get
            Set
                Me.siteKeysField = value
            End Set
        End Property
        
        Public Property ParentCannedID() As Integer
            Get
                Return Me.parentCannedIDField
            End Get
            Set
                Me.parentCannedIDField = value
            End Set
        End Property
        
        Public Property Content() As String
            Get
                Return Me.contentField
            End Get
            Set
                Me.contentField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Attachments is one String; if it names several items, splitting them is up to the
        ''' caller.
        ''' </summary>
        Public Property Attachments() As String
            Get
                Return Me.attachmentsField
            End Get
            Set
                Me.attachmentsField = value
            End Set
        End Property
        
        Public Property CreatedByUser() As String
            Get
                Return Me.createdByUserField
            End Get
            Set
                Me.createdByUserField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Value-type properties such as Date and Integer have no companion Specified flag, so the
        ''' serializer always writes them and sends the default when they were never set.
        ''' </summary>
        Public Property Dated() As Date
            Get
                Return Me.datedField
            End Get
            Set
                Me.datedField = value
            End Set
        End Property
        
        Public Property Keywords() As String
            Get
                Return Me.keywordsField
            End Get
            Set
                Me.keywordsField = value
            End Set
        End Property
        
        Public Property SkillID() As Integer
            Get
                Return Me.skillIDField
            End Get
            Set
                Me.skillIDField = value
            End Set
        End Property
        
        Public Property Subject() As String
            Get
                Return Me.subjectField
            End Get
            Set
                Me.subjectField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Document record, carrying the same attributes as clsCannedInfo and so bound to the same XML
    ''' namespace.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.livechat-vendor.example/webservices/kb/")>  _
    Public Class clsDocument
        
        Private fileNameField As String
        
        ''' <summary>
        ''' Stored independently of FileName, and no hashing happens in this class, so the two stay
        ''' consistent only if the caller sets both.
        ''' </summary>
        Private hashedFileNameField As String
        
        Private uRLField As String
        
        ''' <summary>
        ''' Size is an Int32 and holds at most 2,147,483,647; a larger value in the XML makes
        ''' deserialization throw rather than wrap.
        ''' </summary>
        Private sizeField As Integer
        
        Private datedField As Date
        
        ''' <summary>
        ''' LastAccessed is never updated automatically; reading the object or its other properties
        ''' leaves it unchanged.
        ''' </summary>
        Private lastAccessedField As Date
        
        Private createdByUserField As String
        
        Private visitorNameField As String
        
        ''' <summary>
        ''' No rule ties this flag to whether VisitorName or CreatedByUser is filled; all three are
        ''' set independently.
        ''' </summary>
        Private visitorUploadedField As Boolean
        
        ''' <summary>
        ''' SiteKey is an Integer here, but clsCannedInfo and clsSkillInfo keep SiteKeys as a
        ''' String, so moving a value between them needs an explicit conversion under Option Strict.
        ''' </summary>
        Private siteKeyField As Integer
        
        Public Property FileName() As String
            Get
                Return Me.fileNameField
            End Get
            Set
                Me.fileNameField = value
            End Set
        End Property
        
        Public Property HashedFileName() As String
            Get
                Return Me.hashedFileNameField
            End Get
            Set
                Me.hashedFileNameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' URL is kept as plain text with no format check.
        ''' </summary>
        Public Property URL() As String
            Get
                Return Me.uRLField
            End Get
            Set
                Me.uRLField = value
            End Set
        End Property
        
        Public Property Size() As Integer
            Get
                Return Me.sizeField
            End Get
            Set
                Me.sizeField = value
            End Set
        End Property
        
        Public Property Dated() As Date
            Get
                Return Me.datedField
            End Get
            Set
                Me.datedField = value
            End Set
        End Property
        
        Public Property LastAccessed() As Date
            Get
                Return Me.lastAccessedField
            End Get
            Set
                Me.lastAccessedField = value
            End Set
        End Property
        
        Public Property CreatedByUser() As String
            Get
                Return Me.createdByUserField
            End Get
            Set
                Me.createdByUserField = value
            End Set
        End Property
        
        Public Property VisitorName() As String
            Get
                Return Me.visitorNameField
            End Get
            Set
                Me.visitorNameField = value
            End Set
        End Property
        
        Public Property VisitorUploaded() As Boolean
            Get
                Return Me.visitorUploadedField
            End Get
            Set
                Me.visitorUploadedField = value
            End Set
        End Property
        
        Public Property SiteKey() As Integer
            Get
                Return Me.siteKeyField
            End Get
            Set
                Me.siteKeyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Chat search result, the largest of the four records, with one flat scalar property per value
    ''' and no nested types.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.livechat-vendor.example/webservices/kb/")>  _
    Public Class clsChatSearchResult
        
        Private siteKeyField As Integer
        
        Private chatUIDField As String
        
        Private datedField As Date
        
        Private takenByUserField As String
        
        Private takenByDeptField As String
        
        ''' <summary>
        ''' Skill IDs arrive packed in one String, unlike the Integer SkillID of clsCannedInfo and
        ''' clsSkillInfo, so matching them requires the caller to split and parse it.
        ''' </summary>
        Private requestedSkillIDsField As String
        
        Private requestedDeptField As String
        
        ''' <summary>
        ''' StartTime and FinishTime are stored separately and no duration is computed here; a
        ''' caller derives it, so a start of 10:00:00 and a finish of 10:05:30 give 330 seconds.
        ''' Nothing ensures that FinishTime is not earlier than StartTime.
        ''' </summary>
        Private startTimeField As Date
        
        Private finishTimeField As Date
        
        ''' <summary>
        ''' WaitedForSecs is stored as sent, not derived from the two times, so it can disagree with
        ''' them.
        ''' </summary>
        Private waitedForSecsField As Integer
        
        Private invitedField As Boolean
        
        ''' <summary>
        ''' Rating and SentimentScore are bare Integers with no range enforced; an absent element
        ''' leaves 0, which cannot be told apart from a real score of 0.
        ''' </summary>
        Private ratingField As Integer
        
        Private sentimentScoreField As Integer
        
        Private languageField As String
        
        ''' <summary>
        ''' Translation is a Boolean independent of Language; False is also what an absent element
        ''' yields.
        ''' </summary>
        Private translationField As Boolean
        
        Private visitIDField As Integer
        
        ''' <summary>
        ''' Visitor strings read Nothing, not an empty string, when the service omits them, and the
        ''' serializer leaves them out again when they are Nothing on the way back, so callers
        ''' should check for both Nothing and empty values.
        ''' </summary>
        Private visitorNameField As String
        
        Private visitorVisitNumberField As Integer
        
        Private visitorIPField As String
        
        Private visitorUserNameField As String
        
        Private visitorDNSField As String
        
        Private visitorLocationField As String
        
        Private visitorEmailField As String
        
        Private visitorPhoneField As String
        
        Private visitorLeftMessageTextField As String
        
        Private visitorFirstLineField As String
        
        ''' <summary>
        ''' The Missed group is not kept consistent here: MissedSeen, MissedSeenByUser and the
        ''' callback fields can be set whether or not Missed is True.
        ''' </summary>
        Private missedField As Boolean
        
        Private missedSeenField As Boolean
        
        Private missedWantsCallbackField As Boolean
        
        ''' <summary>
        ''' When no callback time was sent, this reads Date.MinValue, the same value any unset date
        ''' has.
        ''' </summary>
        Private missedWantsCallbackOnField As Date
        
        Private missedSeenByUserField As String
        
        ''' <summary>
        ''' TranscriptURL is plain text; nothing here fetches or checks it.
        ''' </summary>
        Private transcriptURLField As String
        
        Public Property SiteKey() As Integer
            Get
                Return Me.siteKeyField
            End Get
            Set
                Me.siteKeyField = value
            End Set
        End Property
        
        Public Property ChatUID() As String
            Get
                Return Me.chatUIDField
            End Get
            Set
                Me.chatUIDField = value
            End Set
        End Property
        
        Public Property Dated() As Date
            Get
                Return Me.datedField
            End Get
            Set
                Me.datedField = value
            End Set
        End Property
        
        Public Property TakenByUser() As String
            Get
                Return Me.takenByUserField
            End Get
            Set
                Me.takenByUserField = value
            End Set
        End Property
        
        Public Property TakenByDept() As String
            Get
                Return Me.takenByDeptField
            End Get
            Set
                Me.takenByDeptField = value
            End Set
        End Property
        
        Public Property RequestedSkillIDs() As String
            Get
                Return Me.requestedSkillIDsField
            End Get
            Set
                Me.requestedSkillIDsField = value
            End Set
        End Property
        
        Public Property RequestedDept() As String
            Get
                Return Me.requestedDeptField
            End Get
            Set
                Me.requestedDeptField = value
            End Set
        End Property
        
        Public Property StartTime() As Date
            Get
                Return Me.startTimeField
            End Get
            Set
                Me.startTimeField = value
            End Set
        End Property
        
        Public Property FinishTime() As Date
            Get
                Return Me.finishTimeField
            End Get
            Set
                Me.finishTimeField = value
            End Set
        End Property
        
        Public Property WaitedForSecs() As Integer
            Get
                Return Me.waitedForSecsField
            End Get
            Set
                Me.waitedForSecsField = value
            End Set
        End Property
        
        Public Property Invited() As Boolean
            Get
                Return Me.invitedField
            End Get
            Set
                Me.invitedField = value
            End Set
        End Property
        
        Public Property Rating() As Integer
            Get
                Return Me.ratingField
            End Get
            Set
                Me.ratingField = value
            End Set
        End Property
        
        Public Property SentimentScore() As Integer
            Get
                Return Me.sentimentScoreField
            End Get
            Set
                Me.sentimentScoreField = value
            End Set
        End Property
        
        Public Property Language() As String
            Get
                Return Me.languageField
            End Get
            Set
                Me.languageField = value
            End Set
        End Property
        
        Public Property Translation() As Boolean
            Get
                Return Me.translationField
            End Get
            Set
                Me.translationField = value
            End Set
        End Property
        
        Public Property VisitID() As Integer
            Get
                Return Me.visitIDField
            End Get
            Set
                Me.visitIDField = value
            End Set
        End Property
        
        Public Property VisitorName() As String
            Get
                Return Me.visitorNameField
            End Get
            Set
                Me.visitorNameField = value
            End Set
        End Property
        
        Public Property VisitorVisitNumber() As Integer
            Get
                Return Me.visitorVisitNumberField
            End Get
            Set
                Me.visitorVisitNumberField = value
            End Set
        End Property
        
        Public Property VisitorIP() As String
            Get
                Return Me.visitorIPField
            End Get
            Set
                Me.visitorIPField = value
            End Set
        End Property
        
        Public Property VisitorUserName() As String
            Get
                Return Me.visitorUserNameField
            End Get
            Set
                Me.visitorUserNameField = value
            End Set
        End Property
        
        Public Property VisitorDNS() As String
            Get
                Return Me.visitorDNSField
            End Get
            Set
                Me.visitorDNSField = value
            End Set
        End Property
        
        Public Property VisitorLocation() As String
            Get
                Return Me.visitorLocationField
            End Get
            Set
                Me.visitorLocationField = value
            End Set
        End Property
        
        Public Property VisitorEmail() As String
            Get
                Return Me.visitorEmailField
            End Get
            Set
                Me.visitorEmailField = value
            End Set
        End Property
        
        Public Property VisitorPhone() As String
            Get
                Return Me.visitorPhoneField
            End Get
            Set
                Me.visitorPhoneField = value
            End Set
        End Property
        
        Public Property VisitorLeftMessageText() As String
            Get
                Return Me.visitorLeftMessageTextField
            End Get
            Set
                Me.visitorLeftMessageTextField = value
            End Set
        End Property
        
        Public Property VisitorFirstLine() As String
            Get
                Return Me.visitorFirstLineField
            End Get
            Set
                Me.visitorFirstLineField = value
            End Set
        End Property
        
        Public Property Missed() As Boolean
            Get
                Return Me.missedField
            End Get
            Set
                Me.missedField = value
            End Set
        End Property
        
        Public Property MissedSeen() As Boolean
            Get
                Return Me.missedSeenField
            End Get
            Set
                Me.missedSeenField = value
            End Set
        End Property
        
        Public Property MissedWantsCallback() As Boolean
            Get
                Return Me.missedWantsCallbackField
            End Get
            Set
                Me.missedWantsCallbackField = value
            End Set
        End Property
        
        Public Property MissedWantsCallbackOn() As Date
            Get
                Return Me.missedWantsCallbackOnField
            End Get
            Set
                Me.missedWantsCallbackOnField = value
            End Set
        End Property
        
        Public Property MissedSeenByUser() As String
            Get
                Return Me.missedSeenByUserField
            End Get
            Set
                Me.missedSeenByUserField = value
            End Set
        End Property
        
        Public Property TranscriptURL() As String
            Get
                Return Me.transcriptURLField
            End Get
            Set
                Me.transcriptURLField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Skill record, shaped like clsCannedInfo with an ID, a parent ID, a SiteKeys string and
    ''' keywords, and bound to the same XML namespace.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.livechat-vendor.example/webservices/kb/")>  _
    Public Class clsSkillInfo
        
        Private skillIDField As Integer
        
        Private datedField As Date
        
        Private siteKeysField As String
        
        ''' <summary>
        ''' Links skills only by number; no existence or loop check is made.
        ''' </summary>
        Private parentSkillIDField As Integer
        
        Private skillNameField As String
        
        Private descriptionField As String
        
        ''' <summary>
        ''' Email is stored as given, with no format check.
        ''' </summary>
        Private emailField As String
        
        Private createdByUserField As String
        
        ''' <summary>
        ''' Keywords is one String, as in clsCannedInfo; any splitting into separate words happens
        ''' outside this class.
        ''' </summary>
        Private keywordsField As String
        
        Public Property SkillID() As Integer
            Get
                Return Me.skillIDField
            End Get
            Set
                Me.skillIDField = value
            End Set
        End Property
        
        Public Property Dated() As Date
            Get
                Return Me.datedField
            End Get
            Set
                Me.datedField = value
            End Set
        End Property
        
        Public Property SiteKeys() As String
            Get
                Return Me.siteKeysField
            End Get
            Set
                Me.siteKeysField = value
            End Set
        End Property
        
        Public Property ParentSkillID() As Integer
            Get
                Return Me.parentSkillIDField
            End Get
            Set
                Me.parentSkillIDField = value
            End Set
        End Property
        
        Public Property SkillName() As String
            Get
                Return Me.skillNameField
            End Get
            Set
                Me.skillNameField = value
            End Set
        End Property
        
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        Public Property Email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        Public Property CreatedByUser() As String
            Get
                Return Me.createdByUserField
            End Get
            Set
                Me.createdByUserField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Declared last, so the serializer writes this element last for each skill record.
        ''' </summary>
        Public Property Keywords() As String
            Get
                Return Me.keywordsField
            End Get
            Set
                Me.keywordsField = value
            End Set
        End Property
    End Class
    
End Namespace
