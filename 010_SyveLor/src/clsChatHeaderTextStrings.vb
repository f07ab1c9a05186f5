Namespace SyveLor
''' <summary>
''' Header labels for chat transcripts. Every field starts in English, and a language only overrides
''' the fields it sets.
''' </summary>
Public Class clsChatHeaderTextStrings
    ''' <summary>
    ''' Language holds the lowercased code the constructor picked, and SetStrings uses it to choose
    ''' a case. SetStrings is private and only the constructor calls it, so assigning a new Language
    ''' afterwards leaves every label unchanged; create a new instance to switch language.
    ''' </summary>
    Public Language As String = "en"
    ''' <summary>
    ''' The label fields are public and writable. Each instance's fields are set from these
    ''' initialisers when it is created, so a caller can overwrite one label on one instance without
    ''' touching other instances.
    ''' </summary>
    Public Site As String = "Site"
    Public Name As String = "Name"
    Public EmailAddress As String = "Email Address"
    Public PhoneNumber As String = "Phone Number"
    Public Location As String = "Location"
    Public DNS As String = "DNS"
    Public ChattedTo As String = "Chatted To"
    Public Department As String = "Department"
    Public Skill As String = "Skill"
    ''' <summary>
    ''' The name is DateString, not Date, because Date is a Visual Basic keyword. AndString and
    ''' OnString avoid the And and On keywords in the same way.
    ''' </summary>
    Public DateString As String = "Date"
    Public LeftMessage As String = "Left Message"
    Public ResponseFrom As String = "Response From"
    Public ContinueTheConversation As String = "Continue The Conversation"

    Public ChatWith As String = "Chat With"
    Public AndString As String = "And"
    Public OnString As String = "On"

    Public Says As String = "Says"
    Public At As String = "At"
    Public UploadedAFile As String = "Uploaded A File"
    Public WhisperedAt As String = "Whispered At"
    Public VisitorUploaded As String = "Visitor Uploaded"

    Public Started As String = "Started"
    Public Finished As String = "Finished"
    Public Notes As String = "Notes"
    Public WrapUp As String = "Wrap Up"

    Public VisitorClosedSession As String = "Visitor Closed Session"
    Public OperatorClosedSession As String = "Operator Closed Session"
    Public ViewInBrowser As String = "View In Browser"

    ''' <summary>
    ''' Lang is the language code to apply. An empty code and any unrecognised code both end with
    ''' English labels: for example "it" lowercases to "it", reaches Case Else and changes nothing.
    ''' </summary>
    Public Sub New(Lang As String)
        ' With On Error Resume Next, a Nothing Lang makes both Lang lines fail. Language then
        ' stays "en" and the English defaults are kept.
        On Error Resume Next
        ' Only a zero-length string is caught here. Text such as " fr" or "fr " is not trimmed, so
        ' it reaches SetStrings unchanged, matches no case and gives English.
        If Lang.Length = 0 Then Lang = "en"
        ' Lowercasing lets "FR" match "fr". A regional code such as "fr-FR" matches no case, so it
        ' gets English.
        Language = Lang.ToLower
        ' SetStrings reads Language, so it must run after the assignment above. If it ran earlier,
        ' it would see the "en" initialiser and apply no translation.
        SetStrings()
    End Sub
    Private Sub SetStrings()
        ' The cases compare against the lowercased code, so a caller passing "DE" gets "de" here
        ' and selects the German case.
        Select Case Language
            ' English needs no changes, because the field initialisers already hold the English
            ' text.
            Case "en"

            ' PhoneNumber, DNS, DateString and VisitorUploaded are not set in any language case,
            ' so they stay in English in every language.
            Case "fr"
                'French
                Site = "Site Internet"
                ' Each of the six non-English cases assigns the same 24 fields. A label added to
                ' the class keeps its English initialiser in any case that does not assign it.
                Name = "Prénom"
                EmailAddress = "Adresse e-mail"
                Location = "Emplacement"
                ChattedTo = "Bavardé à"
                Department = "Département"
                LeftMessage = "Message"
                ResponseFrom = "Réponse de"
                ContinueTheConversation = "Continuer la conversation"

                ChatWith = "Parler avec"
                OnString = "Sur"
                AndString = "et"

                Says = "Dit"
                At = "à"
                UploadedAFile = "Téléchargé"
                WhisperedAt = "chuchoté"

                Started = "Commencé"
                Finished = "Fini"
                WrapUp = "Conclure"
                Notes = "Remarques"

                VisitorClosedSession = "Visiteur terminé"
                OperatorClosedSession = "Opérateur terminé"
                ViewInBrowser = "Voir dans le navigateur"

                Skill = "Compétence"
            ' Spanish assigns the same fields as French, so any label missing here would fall back
            ' to its English initialiser instead of failing.
            Case "es"
                'Spanish
                Site = "Sitio web"
                Name = "Nombre"
                EmailAddress = "Dirección de correo electrónico"
                Location = "Ubicación"
                ChattedTo = "Conversado con"
                Department = "Departamento"
                LeftMessage = "Mensaje"
                ResponseFrom = "Respuesta"
                ContinueTheConversation = "Continuar la conversación"

                ChatWith = "Chatear con"
                ' The Spanish OnString label is "en", the same text as the English language code.
                ' It is only label text and has no link to Language or to case selection.
                OnString = "en"
                AndString = "y"

                Says = "dice"
                At = "A"
                UploadedAFile = "Cargado"
                WhisperedAt = "Susurrado"

                Started = "Empezado"
                Finished = "Terminado"
                WrapUp = "Finalizar"
                Notes = "notas"

                VisitorClosedSession = "El visitante cerró el chat"
                OperatorClosedSession = "El operador cerró el chat"
                ViewInBrowser = "Ver en el navegador"

                Skill = "Habilidad"
            Case "de"
                'German
                Site = "Webseite"
                ' German assigns "Name", which is identical to the English default. The line
                ' changes no output, but it keeps the German case listing the same 24 fields as
                ' the other languages.
                Name = "Name"
                EmailAddress = "Email"
                Location = "Lage"
                ChattedTo = "Gequatscht zu"
                Department = "Abteilung"
                LeftMessage = "Nachricht"
                ResponseFrom = "Antwort von"
                ContinueTheConversation = "Setzen Sie das Gespräch fort"

                ChatWith = "Plaudern mit"
                OnString = "auf"
                AndString = "und"

                Says = "Sagt"
                At = "bei"
                UploadedAFile = "Hochgeladene Datei"
                WhisperedAt = "Flüsterte"

                ' Each Started value is used as it stands; no case adds punctuation or spacing to
                ' it.
                Started = "Fing an bei"
                Finished = "Fertig"
                WrapUp = "Beenden"
                Notes = "Notizen"

                VisitorClosedSession = "Besucher geschlossener Chat"
                OperatorClosedSession = "Operator geschlossener Chat"
                ViewInBrowser = "Im Browser anzeigen"

                Skill = "Fertigkeit"
            Case "pt"
                'Portuguese
                Site = "Local na rede Internet"
                Name = "Nome"
                EmailAddress = "Endereço de e-mail"
                Location = "Localização"
                ChattedTo = "Bate-papo para"
                Department = "Departamento"
                LeftMessage = "Deixou uma mensagem"
                ResponseFrom = "Resposta de"
                ContinueTheConversation = "Continue a conversa"

                ChatWith = "Conversar com"
                ' Portuguese gives OnString and At the same text "Em", as the next group shows, so
                ' the two labels read the same in Portuguese output.
                OnString = "Em"
                AndString = "e"

                Says = "Diz"
                At = "Em"
                UploadedAFile = "Carregou um arquivo"
                WhisperedAt = "Sussurro"

                Started = "Começado"
                Finished = "Acabado"
                WrapUp = "Embrulhar"
                Notes = "Notas"

                VisitorClosedSession = "Chat fechado visitante"
                OperatorClosedSession = "Chat fechado pelo operador"

                ViewInBrowser = "Ver no navegador"

                Skill = "Habilidade"
            Case "zh"
                'Chinese
                Site = "网站"
                ' The Chinese strings are plain Unicode literals like all other labels; no case
                ' does any encoding or conversion.
                Name = "名称"
                EmailAddress = "电子邮件"
                Location = "位置"
                ChattedTo = "聊天"
                Department = "部"
                LeftMessage = "信息"
                ResponseFrom = "回应"
                ContinueTheConversation = "继续谈话"

                ChatWith = "和...聊天"
                OnString = "上"
                AndString = "和"

                Says = "说"
                At = "在"
                UploadedAFile = "上传"
                WhisperedAt = "耳语"

                Started = "开始时间"
                Finished = "完成时间"
                WrapUp = "敲定"
                Notes = "笔记"

                VisitorClosedSession = "访客关闭聊天"
                OperatorClosedSession = "操作员关闭聊天"
                ViewInBrowser = "在浏览器中查看"

                Skill = "技能"
            Case "ar"
                'Arabic
                Site = "موقع الكتروني"
                ' The Arabic labels are assigned like every other language. Nothing in this class
                ' sets text direction, so these fields carry only the characters.
                Name = "اسم"
                EmailAddress = "عنوان البريد الإلكتروني"
                Location = "موقعك"
                ChattedTo = "تمت المشاركة في"
                Department = "قسم، أقسام"
                LeftMessage = "رسالة"
                ResponseFrom = "رد من"
                ContinueTheConversation = "متابعة المحادثة"

                ChatWith = "الدردشة مع"
                OnString = "على"
                AndString = "و"

                Says = "يقول"
                At = "في"
                UploadedAFile = "تم تحميل ملف"
                WhisperedAt = "همسات"

                Started = "بدأت"
                Finished = "تم الانتهاء من"
                WrapUp = "يتم إحتوائه"
                Notes = "ملاحظات"

                VisitorClosedSession = "أغلق الزائر الدردشة"
                OperatorClosedSession = "أغلقت المشغل الدردشة"
                ViewInBrowser = "عرض في المتصفح"

                ' Skill is assigned last in each case, away from its declared place beside
                ' Department. Order within a case has no effect, because each line sets a
                ' different field and none reads another.
                Skill = "مهارة"
            ' Unrecognised language codes keep every English default.
            Case Else

        End Select
    End Sub
End Class
End Namespace
