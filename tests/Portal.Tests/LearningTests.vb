''' <summary>
''' Modules through the running site: e-learning, events, speakers, sports, alumni, games,
''' forms, reviews, library, chat rooms and live support, as the admin and two members use them.
''' </summary>
Public Class LearningTests
    Implements IClassFixture(Of PortalSite)

    ''' <summary>
    ''' One PortalSite instance is shared by every test in this class, so members, categories and
    ''' setup values made by one test are still there for the next; that is why Member checks for an
    ''' existing username and why tests restore settings they change.
    ''' </summary>
    Private ReadOnly site As PortalSite
    ''' <summary>
    ''' The escaped slash prints a literal "/" whatever the machine's date separator is, so a day
    ''' such as 5 March 2030 becomes "03/05/2030" in every form post. As a Shared field it is worked
    ''' out once, when the class is first used.
    ''' </summary>
    Private Shared ReadOnly sToday As String = Date.Today.ToString("MM\/dd\/yyyy")

    Public Sub New(ByVal fixture As PortalSite)
        ' xUnit hands the same fixture to each test instance.
        site = fixture
    End Sub

    ''' <summary>A member signed up (once) and logged in; "admin" logs in with its install password.</summary>
    Private Function Member(ByVal user As String) As Browser
        ' A fresh Browser has no cookies yet. Everything it does after the login below runs under
        ' that member's session.
        Dim b As New Browser(site)
        ' Only non-admin users who are not yet in Members are signed up; "admin" is never signed
        ' up. A name used by an earlier test is simply logged in again with Pass1.
        If user <> "admin" AndAlso CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE Username='" & user & "'")) = 0 Then
            ' A recursive call to Member that cannot recurse again, because the user is "admin".
            ' It gives a logged-in admin browser for changing the setup.
            Dim admin As Browser = Member("admin")
            ' The setup form is submitted with SignupVerify set to No before the signup post
            ' below. Any later signup therefore goes through under the setting in force at that
            ' point.
            admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=997"), "SetupForm", New Dictionary(Of String, String) From {{"SignupVerify", "No"}})
            ' Every test member gets the password Pass1, an example.com address and the last name
            ' Test. Both password fields must match.
            b.Post("signup.aspx?DoAction=SaveSignup", "Username=" & user & "&Password=Pass1&PasswordRe=Pass1&EmailAddress=" & user & "@example.com&FirstName=" & user & "&LastName=Test")
        End If
        ' The admin logs in with Secret1 and every other member with Pass1, the password set by
        ' the signup above.
        b.Post("login.aspx?DoAction=Validate", "Username=" & user & "&Password=" & If(user = "admin", "Secret1", "Pass1"))
        ' A successful login answers with a redirect to account.aspx. A wrong password or a failed
        ' signup stops the test here, not in a later step.
        Assert.Contains("account.aspx", b.Location)
        Return b
    End Function

    Private Function Q(ByVal sql As String) As String
        ' Convert.ToString turns Nothing and DBNull into an empty string, so a query that finds no
        ' row gives "" rather than throwing.
        Return Convert.ToString(site.Scalar(sql))
    End Function

    Private Sub Category(ByVal id As Long, ByVal moduleID As Integer, ByVal name As String, Optional ByVal catType As String = "")
        ' The CatID doubles as the UniqueID of the link rows written below. The access and write
        ' key lists are pipe-delimited literals, with Sharing set to 1.
        site.Scalar("INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,AccessKeys,WriteKeys,Sharing) VALUES(" & id & ",0,'" & name & "','" & catType & "','|1|,|2|,|3|,|4|','|2|,|3|,|4|',1)")
        ' Links the category to the given module. Without this row the module's pages would have
        ' no category with this id to list.
        site.Scalar("INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES(" & id & "," & id & "," & moduleID & ")")
        ' Links the category to portal 0, the portal every test page runs under.
        site.Scalar("INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES(" & id & "," & id & ",0)")
    End Sub

    <Fact>
    Public Sub CoursesAreAddedTakenExaminedAndApproved()
        ' The course category, linked to module 37, the module id the e-learning pages use.
        Category(37101, 37, "Computers")
        Dim admin As Browser = Member("admin")
        ' Two courses in one category, one free (price 0) and one priced at 25. Both run for 90
        ' days from today, so they are current when the member looks.
        For Each course As String In {"CourseName=Intro+VB&CoursePrice=0", "CourseName=Advanced+VB&CoursePrice=25"}
            admin.Post("cwadmin/admelearning.aspx?DoAction=SaveCourse", "CatID=37101&CourseID=&PortalID=0&Instructor=admin&StartDate=" & sToday & "&EndDate=" & Date.Today.AddDays(90).ToString("MM\/dd\/yyyy") & "&Credits=3&RecurringPrice=0&RecurringCycle=1&CourseDescription=VB&" & course)
        Next
        ' The form's "+" arrives as a space, so "Intro+VB" is stored and looked up as 'Intro VB'.
        Dim free As String = Q("SELECT CourseID FROM ELearnCourses WHERE CourseName='Intro VB'"), paid As String = Q("SELECT CourseID FROM ELearnCourses WHERE CourseName='Advanced VB'")
        Assert.Contains("Advanced VB", admin.Get("cwadmin/admelearning.aspx?DoAction=ManageCourses"))
        ' The exam belongs to the free course and is open for a week from today.
        admin.Post("cwadmin/admelearning.aspx?DoAction=SaveExam", "ExamID=&CourseID=" & free & "&ExamName=Midterm&StartDate=" & sToday & "&EndDate=" & Date.Today.AddDays(7).ToString("MM\/dd\/yyyy") & "&Description=mid")
        ' Reads ExamID with no filter. At this point the test has added exactly one exam.
        Dim exam As String = Q("SELECT ExamID FROM ELearnExams")
        ' The question form of the exam's "Add Question" link sends the admin back to the exam of its course.
        admin.Submit(admin.Get("cwadmin/admelearning.aspx?DoAction=ModifyQuestion&ExamID=" & exam & "&CourseID=" & free & "&PortalID=0"), "frmQuestion", New Dictionary(Of String, String) From {{"QuestionType", "MC"}, {"QuestionNo", "1"}, {"QuestionHeader", "2+2"}, {"Answer1", "3"}, {"Answer2", "4"}, {"RightAnswer", "4"}})
        ' After the save the admin is redirected to ModifyExam for this same course and exam. The
        ' ids in the query string must match.
        Assert.Contains("DoAction=ModifyExam&CourseID=" & free & "&ExamID=" & exam, admin.Location)
        ' A fill-in question (FB) whose right answer is "Paris", saved directly without opening
        ' its form.
        admin.Post("cwadmin/admelearning.aspx?DoAction=SaveQuestion&PortalID=0", "QuestionID=&ExamID=" & exam & "&QuestionType=FB&QuestionNo=2&QuestionHeader=Capital+of+France&RightAnswer=Paris")
        ' The question ids become the field names of the exam answers posted below.
        Dim q1 As String = Q("SELECT QuestionID FROM ELearnExamQuestions WHERE QuestionNo=1"), q2 As String = Q("SELECT QuestionID FROM ELearnExamQuestions WHERE QuestionNo=2")

        Dim ann As Browser = Member("ann")
        ' A member sees the course in the category listing.
        Assert.Contains("Intro VB", ann.Get("elearning.aspx?CatID=37101&ListUnder=0"))
        ' The search on "Advanced" returns the paid course.
        Assert.Contains("Advanced VB", ann.Post("elearning.aspx?DoAction=Search", "SearchText=Advanced"))
        ' An unknown CourseID gives the not-found message rather than an error page.
        Assert.Contains("The record you requested could not be found", ann.Get("elearning.aspx?DoAction=ViewCourse&CourseID=12345"))
        ' Registering for the free course completes at once.
        ann.Post("elearning.aspx?DoAction=SaveCourse", "CatID=37101&CourseID=" & free)
        Assert.Contains("DoAction=CourseRegistered", ann.Location)
        ' A second registration for the same course is refused, with CourseExists instead of a new
        ' student row.
        ann.Post("elearning.aspx?DoAction=SaveCourse", "CatID=37101&CourseID=" & free)
        Assert.Contains("DoAction=CourseExists", ann.Location)
        ' A paid course goes to the cart and waits for the admin.
        Dim bob As Browser = Member("bob")
        ' The paid course sends the member to the cart rather than to CourseRegistered.
        bob.Post("elearning.aspx?DoAction=SaveCourse", "CatID=37101&CourseID=" & paid)
        Assert.Contains("addcart.aspx", bob.Location)
        ' A student row exists anyway, created before payment.
        Dim student As String = Q("SELECT StudentID FROM ELearnStudents WHERE CourseID=" & paid)
        ' The row starts inactive.
        Assert.False(CBool(site.Scalar("SELECT Active FROM ELearnStudents WHERE StudentID=" & student)))
        ' Approval is a plain GET carrying Active=Yes, the StudentID and the CourseID.
        admin.Get("cwadmin/admelearning.aspx?DoAction=ApproveStudent&Active=Yes&StudentID=" & student & "&CourseID=" & paid)
        ' After the approval GET the same row is active.
        Assert.True(CBool(site.Scalar("SELECT Active FROM ELearnStudents WHERE StudentID=" & student)))

        ' The exam: its list, its questions, one try only, the grade.
        Assert.Contains("ExamID=" & exam, ann.Follow(ann.Get("elearning.aspx"), "Exams"))
        ' The exam page lists the questions by their headers.
        Assert.Contains("Capital of France", ann.Get("elearning.aspx?DoAction=TakeExam&ExamID=" & exam))
        ' Each answer is posted under its question id. "4" is the right choice for question 1;
        ' "paris" differs from the stored "Paris" only in case.
        ann.Post("elearning.aspx?DoAction=SaveExam", "ExamID=" & exam & "&" & q1 & "=4&" & q2 & "=paris")
        ' The first try is accepted.
        Assert.Contains("ExamSuccessfull", ann.Location)
        ' A second try with two wrong answers is refused as ExamExists.
        ann.Post("elearning.aspx?DoAction=SaveExam", "ExamID=" & exam & "&" & q1 & "=3&" & q2 & "=Rome")
        Assert.Contains("ExamExists", ann.Location)
        ' Both answers scored, so the grade is 100, not 50; the lower-case "paris" counted as
        ' right. The second, wrong try did not overwrite the grade.
        Assert.Equal("100", Q("SELECT Grade FROM ELearnExamGrades"))
        ' The review page shows the answer as the member typed it, in lower case.
        Assert.Contains("paris", ann.Get("elearning.aspx?DoAction=ViewExam&ExamID=" & exam))
    End Sub

    <Fact>
    Public Sub HomeworkIsUploadedSubmittedAndGraded()
        ' A second e-learning category, so this test does not depend on the previous test's
        ' category.
        Category(37201, 37, "Languages")
        Dim admin As Browser = Member("admin")
        ' Start and end date are both today, with price 0, so members can register directly.
        admin.Post("cwadmin/admelearning.aspx?DoAction=SaveCourse", "CatID=37201&CourseID=&PortalID=0&Instructor=admin&CourseName=French&StartDate=" & sToday & "&EndDate=" & sToday & "&Credits=1&CoursePrice=0&RecurringPrice=0")
        Dim course As String = Q("SELECT CourseID FROM ELearnCourses WHERE CourseName='French'")
        ' The assignment goes through the upload page with its file, verbs.txt. The page answers
        ' with a form, frmUpload, that finishes the save.
        Dim html As String = admin.PostFile("cwadmin/upload.aspx?DoAction=SaveAssignment&PortalID=0", "UploadDirectory=AttachmentDir&PageName=/cwadmin/admelearning.aspx&FileType=All&ModuleID=37&HomeID=&CourseID=" & course & "&HWTitle=Verbs&DueDate=" & Date.Today.AddDays(9).ToString("MM\/dd\/yyyy") & "&Description=Learn+them", "FileName", "verbs.txt", "etre avoir")
        ' Submitting the returned form as it stands completes the assignment save.
        admin.Submit(html, "frmUpload", New Dictionary(Of String, String))
        ' HomeID read unfiltered; this test adds the only homework row.
        Dim home As String = Q("SELECT HomeID FROM ELearnHomework")

        Dim cid As Browser = Member("cid")
        ' Registration in the free course gives the member the course's homework list.
        cid.Post("elearning.aspx?DoAction=SaveCourse", "CatID=37201&CourseID=" & course)
        html = cid.Follow(cid.Get("elearning.aspx"), "Homework")
        ' Takes the stored attachment name from the href of the Download link. A link without that
        ' shape leaves the name empty.
        Dim file As String = Regex.Match(html, "href=""/attachments/([^""]+)""[^>]*>Download").Groups(1).Value
        ' A browser with no session fetches the file, and the content must equal the text uploaded
        ' by the admin.
        Assert.Equal("etre avoir", New Browser(site).Get("attachments/" & file))
        ' The member's answer file goes up in the same two steps as the assignment. Here PageName
        ' is elearning.aspx rather than the admin page.
        html = cid.PostFile("upload.aspx?DoAction=SaveHomework", "UploadDirectory=AttachmentDir&PageName=elearning.aspx&ModuleID=37&FileType=All&CourseID=" & course & "&HomeID=" & home, "FileName", "answer.txt", "je suis")
        cid.Submit(html, "frmUpload", New Dictionary(Of String, String))
        ' After the second step the member is redirected back to the Homework view.
        Assert.Contains("DoAction=Homework", cid.Location)
        ' The member's submission row. Its id is the UniqueID of the matching Uploads row used
        ' below.
        Dim hUser As String = Q("SELECT HUserID FROM ELearnHomeUsers")

        html = admin.Get("cwadmin/admelearning.aspx?DoAction=ModifyAssignment&CourseID=" & course & "&HomeID=" & home)
        ' The assignment page lists the member who handed in.
        Assert.Contains("cid", html)
        ' The admin downloads the member's file from its Download link; a name that leaves the folder is refused.
        Assert.Equal("je suis", admin.Get(WebUtility.HtmlDecode(Regex.Match(html, "href=""(/cwadmin/download_file\.aspx[^""]*)""[^>]*>Download").Groups(1).Value)))
        ' "..%2f" decodes to "../", a name outside the attachment folder, and gets the not-found
        ' message instead of web.config.
        Assert.Contains("could not be found", admin.Get("cwadmin/download_file.aspx?Dir=AttachmentDir&Name=..%2fweb.config"))
        ' The same file is also reachable through getupload.aspx by its UploadID, found from the
        ' HUserID.
        Assert.Equal("je suis", admin.Get("getupload.aspx?Download=Yes&UploadID=" & Q("SELECT UploadID FROM Uploads WHERE UniqueID=" & hUser)))
        ' Grades the submission at 90 with a note. UserID is posted as "x".
        admin.Post("cwadmin/admelearning.aspx?DoAction=SaveGradeAssignment&PortalID=0", "UserID=x&HomeID=" & home & "&HUserID=" & hUser & "&CourseID=" & course & "&Grade=90&HomeNotes=Bien")
        html = cid.Get("elearning.aspx?DoAction=Homework")
        Assert.Contains("Bien", html)
        ' The grade is shown as a percent, so 90 appears as "90%".
        Assert.Contains("90%", html)
    End Sub

    <Fact>
    Public Sub EventTypesAndEventsAreKeptAndShown()
        Dim admin As Browser = Member("admin")
        For Each name As String In {"Workshop", "Webinar"}
            ' Two event types, each posted with the key lists Sel1 and Sel2.
            admin.Post("cwadmin/admevents.aspx?DoAction=SaveType&PortalID=0", "TypeID=&TypeName=" & name & "&Sel1=|1|,|2|,|3|,|4|&Sel2=|2|")
        Next
        ' Both ids are read before Webinar is deleted.
        Dim webinar As String = Q("SELECT TypeID FROM EventTypes WHERE TypeName='Webinar'"), workshop As String = Q("SELECT TypeID FROM EventTypes WHERE TypeName='Workshop'")
        ' The edit form carries the type's name as an input value.
        Assert.Contains("value=""Webinar""", admin.Get("cwadmin/admevents.aspx?DoAction=ModifyType&TypeID=" & webinar))
        ' Deletion is a POST that names the TypeID.
        admin.Post("cwadmin/admevents.aspx?DoAction=DeleteTypes", "TypeID=" & webinar)
        ' The count of Webinar rows is 0 after the delete.
        Assert.Equal("0", Q("SELECT COUNT(*) FROM EventTypes WHERE TypeName='Webinar'"))

        ' Members may not post until the admin gives them the key.
        Assert.Contains("Access denied", Member("dora").Get("events.aspx?DoAction=ModifyEvent"))
        ' BegTime and EndTime are each sent three times, as hour, minutes and AM/PM; this one runs
        ' 9:00 AM to 5:00 PM. It is posted through the public events page while logged in as
        ' admin.
        admin.Post("events.aspx?DoAction=SaveEvent", "EventID=&NewRec=Y&TypeID=" & workshop & "&EventDate=" & sToday & "&BegTime=9&BegTime=00&BegTime=AM&EndTime=5&EndTime=00&EndTime=PM&Recurring=0&RecurringCycle=D&Duration=0&Subject=Code+Camp&Notes=Bring+a+laptop&Shared=1")
        ' A weekly recurring event with Duration 2, posted from the admin page.
        admin.Post("cwadmin/admevents.aspx?DoAction=SaveEvent&PortalID=0", "EventID=&NewRec=Y&TypeID=" & workshop & "&EventDate=" & sToday & "&BegTime=7&BegTime=00&BegTime=PM&EndTime=9&EndTime=00&EndTime=PM&Recurring=1&RecurringCycle=W&Duration=2&Subject=Quiz+Night&Notes=Weekly&Shared=1")
        ' Three rows in all: one for Code Camp and two for Quiz Night.
        Assert.Equal("3", Q("SELECT COUNT(*) FROM EventCalendar WHERE Subject IN ('Code Camp','Quiz Night')"))
        Dim guest As New Browser(site)
        ' A guest's month view for the current month shows today's event.
        Dim html As String = guest.Get("events.aspx?Month=" & Date.Today.Month & "&Year=" & Date.Today.Year)
        Assert.Contains("Code Camp", html)
        Dim id As String = Q("SELECT EventID FROM EventCalendar WHERE Subject='Code Camp'")
        html = guest.Get("events.aspx?DoAction=ViewEvent&EventID=" & id)
        Assert.Contains("Bring a laptop", html)
        ' The three BegTime parts posted above come back as "9:00 AM".
        Assert.Contains("9:00 AM", html)
        ' Keyword search matches "quiz" against the subject "Quiz Night" despite the different
        ' case.
        Assert.Contains("Quiz Night", guest.Post("events.aspx?DoAction=Search", "Keywords=quiz"))
        ' An EventID with no row gives the not-found message.
        Assert.Contains("could not be found", guest.Get("events.aspx?DoAction=ViewEvent&EventID=42"))
        Assert.Contains("Code Camp", admin.Get("cwadmin/admevents.aspx"))
    End Sub

    <Fact>
    Public Sub EventsAdminPageLinksToItsTypesAndForms()
        Dim admin As Browser = Member("admin")
        ' The admin tree's Events entry; the page's own links lead to the type form, the lists and the event form.
        Dim html As String = admin.Follow(admin.Get("cwadmin/admevents.aspx?PortalID=0"), "Add Event Type")
        ' Only TypeName is filled in; the form's other fields go as the page sets them.
        admin.Submit(html, "frmTypes", New Dictionary(Of String, String) From {{"TypeName", "Harvest Fair"}})
        html = admin.Follow(admin.Get("cwadmin/admevents.aspx?PortalID=0"), "Manage Event Types")
        Assert.Contains("Harvest Fair", html)
        ' The type list links on to the event form.
        html = admin.Follow(html, "Post an Event")
        Dim type As String = Q("SELECT TypeID FROM EventTypes WHERE TypeName='Harvest Fair'")
        ' The new type appears as an option of the event form's type list, with its id as the
        ' value.
        Assert.Contains("<option value=""" & type & """>Harvest Fair</option>", html)
        ' Each time is given as one comma-joined value of hour, minutes and AM/PM, in contrast to
        ' the repeated fields posted by the earlier test.
        admin.Submit(html, "frmEvent", New Dictionary(Of String, String) From {{"TypeID", type}, {"EventDate", sToday}, {"BegTime", "10,00,AM"}, {"EndTime", "4,00,PM"}, {"Subject", "Apple Day"}, {"Notes", "Cider"}})
        ' The event was stored under the chosen type.
        Assert.Equal(type, Q("SELECT TypeID FROM EventCalendar WHERE Subject='Apple Day'"))
        Assert.Contains("Apple Day", admin.Follow(html, "Manage Events"))
    End Sub

    <Fact>
    Public Sub SpeakersTopicsAndARequestByMail()
        Dim admin As Browser = Member("admin")
        ' The speaker is saved through the upload page with an empty file name. The returned
        ' frmUpload finishes the save.
        Dim html As String = admin.PostFile("cwadmin/upload.aspx?DoAction=SaveSpeaker&PortalID=0", "UploadDirectory=ImageDir&PageName=/cwadmin/admspeakers.aspx&ModuleID=50&SpeakerID=&Page=&FirstName=Ada&LastName=Lovelace&Title=Dr.&EmailAddress=ada@example.com&Cred=Mathematician&Bio=First+programmer", "FileName", "", "")
        admin.Submit(html, "frmUpload", New Dictionary(Of String, String))
        ' The second speaker is saved straight to the admin page, with no upload step.
        admin.Post("cwadmin/admspeakers.aspx?DoAction=SaveSpeaker", "SpeakerID=&FirstName=Alan&LastName=Turing&Title=Mr.&EmailAddress=alan@example.com&Cred=Codebreaker&Bio=Machines")
        Dim ada As String = Q("SELECT SpeakerID FROM Speakers WHERE LastName='Lovelace'"), alan As String = Q("SELECT SpeakerID FROM Speakers WHERE LastName='Turing'")
        admin.Post("cwadmin/admspeakers.aspx?DoAction=SaveTopic&PortalID=0", "TopicID=&TopicName=Computing")
        Dim topic As String = Q("SELECT TopicID FROM SpeakTopics")
        Assert.Contains("value=""Computing""", admin.Get("cwadmin/admspeakers.aspx?DoAction=ModifyTopic&TopicID=" & topic))
        ' A speech ties a topic to a speaker with a subject; one is added for each speaker.
        admin.Post("cwadmin/admspeakers.aspx?DoAction=SaveSpeech&PortalID=0", "TopicID=" & topic & "&SpeakerID=" & ada & "&Subject=Analytical+engines")
        admin.Post("cwadmin/admspeakers.aspx?DoAction=SaveSpeech&PortalID=0", "TopicID=" & topic & "&SpeakerID=" & alan & "&Subject=Thinking+machines")
        Assert.Contains("Turing", admin.Get("cwadmin/admspeakers.aspx"))

        Dim guest As New Browser(site)
        ' The topic page lists every speech under it.
        Assert.Contains("Thinking machines", guest.Get("speaker.aspx?TopicID=" & topic))
        ' The speaker page shows the credentials, Cred.
        Assert.Contains("Mathematician", guest.Get("speaker.aspx?SpeakerID=" & ada))
        ' The search runs over subjects only.
        html = guest.Get("speaker.aspx?DoAction=Search&Search=machines&SearchFor=Subjects")
        ' Only "Thinking machines" is a matching subject; "Machines" sits in a Bio. The bold tags
        ' are stripped so the count text reads in one piece.
        Assert.Contains("Records Found 1", html.Replace("</b>", "").Replace("<b>", ""))
        html = guest.Get("speaker.aspx?DoAction=Request&SpeakerID=" & alan)
        ' Eve's request for Turing's services.
        guest.Submit(html, "frmRequest", New Dictionary(Of String, String) From {{"FirstName", "Eve"}, {"EmailAddress", "eve@example.com"}, {"SpeakerDate", "01/02/2030"}})
        Dim mail As String = ""
        ' All files in the run/mail folder are read together, since the test does not know the
        ' name of the file the request was written to.
        For Each f As String In Directory.GetFiles(Path.Combine(site.WorkDir, "run", "mail"))
            mail &= File.ReadAllText(f)
        Next
        ' The request goes to the chosen speaker's address.
        Assert.Contains("To: alan@example.com", mail)
        Assert.Contains("A user has requested a Speaker", mail)
    End Sub

    <Fact>
    Public Sub SpeakerSearchOverTwoPagesCountsAndLinksThem()
        ' 21 subjects found, 20 a page (the default).
        For i As Integer = 1 To 21
            ' Subjects "Orbit 01" to "Orbit 21" are written straight into the table with SpeechIDs
            ' 50801 to 50821. The "00" format gives each number two digits.
            site.Scalar("INSERT INTO SpeakSpeeches (PortalID,Subject,SpeakerID,SpeechID,TopicID) VALUES (0,'Orbit " & i.ToString("00") & "',0," & (50800 + i) & ",0)")
        Next
        Dim guest As New Browser(site)
        Dim html As String = guest.Get("speaker.aspx?DoAction=Search&Search=Orbit&SearchFor=Subjects")
        ' 21 rows at 20 a page make two pages.
        Assert.Contains("Page 1 of 2", html.Replace("</b>", "").Replace("<b>", ""))
        ' The test expects "Orbit 21" to be the row left over for the second page.
        Assert.DoesNotContain("Orbit 21", html)
        ' The page link is followed by its text, "2".
        Assert.Contains("Orbit 21", guest.Follow(html, "2"))
    End Sub

    <Fact>
    Public Sub SportsTeamGamesPlayersAndCoach()
        Dim admin As Browser = Member("admin")
        ' The team is saved through the upload page with no file, with UploadVar TEAM and MenSport
        ' 1.
        Dim html As String = admin.PostFile("cwadmin/upload.aspx?DoAction=SaveSport&PortalID=0", "UploadDirectory=ImageDir&PageName=/cwadmin/admsports.aspx&UploadVar=TEAM&ModuleID=45&SportID=&Page=&SportName=Soccer&TeamYear=2030&MenSport=1", "FileName", "", "")
        admin.Submit(html, "frmUpload", New Dictionary(Of String, String))
        ' Hockey is added directly with MenSport 0, as a second sport for the admin list.
        admin.Post("cwadmin/admsports.aspx?DoAction=SaveSport&PortalID=0", "SportID=&SportName=Hockey&TeamYear=2030&MenSport=0")
        Dim soccer As String = Q("SELECT SportID FROM Sports WHERE SportName='Soccer'")
        Assert.Contains("Hockey", admin.Get("cwadmin/admsports.aspx?DoAction=ManageSport"))
        ' "Add Game" on the sports admin page leads to the game form with its Opponent field.
        Assert.Contains("name=""Opponent""", admin.Follow(admin.Get("cwadmin/admsports.aspx?PortalID=0"), "Add Game"))
        ' Three games: a 3-1 conference win a week ago, a 0-0 game two days ahead and a 0-0 game
        ' today.
        For Each game As String In {"Opponent=Tigers&Conference=True&HomeScore=3&OpponentScore=1&PlayDate=" & Date.Today.AddDays(-7).ToString("MM\/dd\/yyyy"), "Opponent=Lions&HomeScore=0&OpponentScore=0&PlayDate=" & Date.Today.AddDays(2).ToString("MM\/dd\/yyyy"), "Opponent=Bears&HomeScore=0&OpponentScore=0&PlayDate=" & sToday}
            ' Each game is saved to soccer with the highlight text "Great save", checked on the
            ' Highlights page at the end.
            admin.Post("cwadmin/admsports.aspx?DoAction=SaveGame&PortalID=0", "GameID=&SportID=" & soccer & "&Highlights=Great+save&PlayTime=7pm&Location=Home&" & game)
        Next
        For Each player As String In {"Pele&PlayerNumber=10", "Messi&PlayerNumber=11"}
            ' The name and number are joined into one string, for example "Pele&PlayerNumber=10",
            ' and appended after FullName=.
            admin.Post("cwadmin/admsports.aspx?DoAction=SavePlayer&PortalID=0", "AthleteID=&SportID=" & soccer & "&Bios=Star&PlayerYear=2&PlayerHeight=170&PlayerPosition=1&HomeTown=Rio&HighSchool=HS&FullName=" & player)
        Next
        ' The coach goes through the upload page with UploadVar COACH and the soccer SportID.
        html = admin.PostFile("cwadmin/upload.aspx?DoAction=SaveCoach&PortalID=0", "UploadDirectory=ImageDir&PageName=/cwadmin/admsports.aspx&UploadVar=COACH&ModuleID=45&CoachID=&Page=&SportID=" & soccer & "&FullName=Bill+Shank&CoachTitle=Head+Coach&Bios=Veteran", "FileName", "", "")
        admin.Submit(html, "frmUpload", New Dictionary(Of String, String))
        Assert.Contains("Bill Shank", admin.Get("cwadmin/admsports.aspx"))
        ' The conference box posts True; the coach's form, saved as it opens, keeps the coach's sport.
        Assert.True(CBool(site.Scalar("SELECT Conference FROM SportsGames WHERE Opponent='Tigers'")))
        ' The coach's edit form is opened by CoachID.
        html = admin.Get("cwadmin/admsports.aspx?DoAction=ModifyCoach&CoachID=" & Q("SELECT CoachID FROM SportsCoaches WHERE FullName='Bill Shank'"))
        ' frmCoach is submitted unchanged, and the upload form it returns is submitted unchanged
        ' too.
        admin.Submit(admin.Submit(html, "frmCoach", New Dictionary(Of String, String)), "frmUpload", New Dictionary(Of String, String))
        ' After both steps the coach still belongs to soccer.
        Assert.Equal(soccer, Q("SELECT SportID FROM SportsCoaches WHERE FullName='Bill Shank'"))
        ' So does a player's form, opened from the players' list (which names no sport).
        html = admin.Get("cwadmin/admsports.aspx?DoAction=ModifyPlayer&AthleteID=" & Q("SELECT AthleteID FROM SportsPlayers WHERE FullName='Pele'") & "&Page=&PortalID=0")
        ' The two forms are again submitted as they open.
        admin.Submit(admin.Submit(html, "frmPlayer", New Dictionary(Of String, String)), "frmUpload", New Dictionary(Of String, String))
        ' After both unchanged submits Pele still belongs to soccer.
        Assert.Equal(soccer, Q("SELECT SportID FROM SportsPlayers WHERE FullName='Pele'"))
        ' The players list is reached from its link on the admin page.
        Assert.Contains("Messi", admin.Follow(admin.Get("cwadmin/admsports.aspx?PortalID=0"), "Manage Players"))
        ' 21 players, 20 a page (the default): the page link below the list opens the next page of players.
        For i As Integer = 20 To 38
            ' Nineteen more soccer players, "Sub 20" to "Sub 38", with AthleteIDs 45920 to 45938.
            ' Together with Pele and Messi that makes 21.
            site.Scalar("INSERT INTO SportsPlayers (PortalID,AthleteID,SportID,FullName,PlayerNumber) VALUES (0," & (45900 + i) & "," & soccer & ",'Sub " & i & "','" & i & "')")
        Next
        ' The "Manage Players" link is followed, then the page link "2".
        html = admin.Follow(admin.Follow(admin.Get("cwadmin/admsports.aspx?PortalID=0"), "Manage Players"), "2")
        ' 21 players at 20 a page leave one for the second page, and the test expects it to be Sub
        ' 38.
        Assert.Contains("Sub 38", html)
        Assert.DoesNotContain("Sub 37", html)

        Dim guest As New Browser(site)
        html = guest.Get("sportsman.aspx")
        ' The guest's sports front page includes the upcoming Lions game.
        Assert.Contains("Lions", html)
        ' The sport list heads the pages; choosing a sport opens its page.
        Assert.Contains("onchange=""document.location='sportsman.aspx?DoAction=Sports&sportid='+this.value""", html)
        ' The soccer team's option is labelled "Men's Soccer", which follows from MenSport=1.
        Assert.Contains("<option value=""" & soccer & """>-- Men's Soccer</option>", html)
        ' The same URL the drop-down's onchange builds, with the soccer id.
        html = guest.Get("sportsman.aspx?DoAction=Sports&sportid=" & soccer)
        Assert.Contains("Messi", html)
        Assert.Contains("Tigers", html)
        ' Today's game, not yet played, is no result: the record is the last week's win only; it is on the schedule.
        Assert.Matches("<b>1-0\s+Overall</b>", html)
        Assert.DoesNotContain(">Tie<", html)
        ' Today's unplayed game still appears on the schedule.
        Assert.Contains("Bears", guest.Get("sportsman.aspx?DoAction=Schedule"))
        ' A player is shown with the name and number joined as "Pele #10".
        Assert.Contains("Pele #10", guest.Get("sportsman.aspx?DoAction=Players&SportID=" & soccer))
        ' The Highlights page for the Tigers game shows its highlight text.
        Assert.Contains("Great save", guest.Get("sportsman.aspx?DoAction=Highlights&GameID=" & Q("SELECT GameID FROM SportsGames WHERE Opponent='Tigers'")))
    End Sub

    <Fact>
    Public Sub AlumniEntriesAreApprovedAndEdited()
        ' Each member posts their own alumni entry; Eli's includes LastAttended and Fay's leaves
        ' it out.
        Member("eli").Post("alumni.aspx?DoAction=SaveAlumni", "AlumniID=&FirstName=Eli&LastName=Grad&EmailAddress=eli@example.com&Major=CS&LastAttended=2001")
        Member("fay").Post("alumni.aspx?DoAction=SaveAlumni", "AlumniID=&FirstName=Fay&LastName=Grad&EmailAddress=fay@example.com&Major=Math")
        Dim eli As String = Q("SELECT AlumniID FROM Alumni WHERE FirstName='Eli'")
        Dim admin As Browser = Member("admin")
        Dim html As String = admin.Get("cwadmin/admalumni.aspx")
        ' The admin list shows entries not yet approved.
        Assert.Contains("fay@example.com", html)
        ' DoAction goes in the body rather than the query string, and approves only the AlumniID
        ' named.
        admin.Post("cwadmin/admalumni.aspx?PortalID=0", "DoAction=ApproveUsers&AlumniID=" & eli)
        Assert.True(CBool(site.Scalar("SELECT Approved FROM Alumni WHERE AlumniID=" & eli)))
        ' Fay's entry, not named in the approval, stays unapproved.
        Assert.False(CBool(site.Scalar("SELECT Approved FROM Alumni WHERE FirstName='Fay'")))
        ' The edit form carries the stored first name as an input value.
        Assert.Contains("value=""Eli""", admin.Get("cwadmin/admalumni.aspx?DoAction=EditAlumni&AlumniID=" & eli))
        ' Saving under the existing AlumniID changes that row rather than adding one.
        admin.Post("cwadmin/admalumni.aspx?DoAction=SaveAlumni&PortalID=0", "AlumniID=" & eli & "&FirstName=Elias&LastName=Grad&EmailAddress=eli@example.com&PortalID=0")
        ' The same AlumniID now holds the new first name.
        Assert.Equal("Elias", Q("SELECT FirstName FROM Alumni WHERE AlumniID=" & eli))
    End Sub

    <Fact>
    Public Sub GamesAreListedEditedAndPlayed()
        Dim admin As Browser = Member("admin")
        ' An empty GameID adds a new game.
        admin.Post("cwadmin/admgames.aspx?DoAction=SaveGame&PortalID=0", "GameID=&GameName=Paddle&Description=Paddles")
        admin.Post("cwadmin/admgames.aspx?DoAction=SaveGame&PortalID=0", "GameID=&GameName=Snake&Description=Apples")
        Dim paddle As String = Q("SELECT GameID FROM Games WHERE GameName='Paddle'")
        ' The edit form shows the stored name.
        Assert.Contains("value=""Paddle""", admin.Get("cwadmin/admgames.aspx?DoAction=EditGame&GameID=" & paddle))
        ' A save carrying the GameID renames that game.
        admin.Post("cwadmin/admgames.aspx?DoAction=SaveGame&PortalID=0", "GameID=" & paddle & "&GameName=Paddle+II&Description=Paddles")
        Dim guest As New Browser(site)
        Dim html As String = guest.Get("games.aspx")
        ' The guest list shows the new name.
        Assert.Contains("Paddle II", html)
        Assert.Contains("Snake", html)
        ' The install's games play their Flash files; one the admin adds has no player of its own.
        Assert.Contains("src=""/games/pong.swf""", guest.Get(Regex.Match(html, "href=""(games\.aspx\?GameID=\d+)"">Pong<").Groups(1).Value))
        html = guest.Get("games.aspx?GameID=" & paddle)
        ' A game added by the admin shows only a link back to the list.
        Assert.Contains("href=""games.aspx"">Go Back", html)
        ' No Flash file is embedded for the added game.
        Assert.DoesNotContain(".swf", html)
    End Sub

    <Fact>
    Public Sub FormsAreBuiltAndAWrongCodeIsRefused()
        Dim admin As Browser = Member("admin")
        ' Two forms; only the first is later made available.
        admin.Post("cwadmin/admforms.aspx?DoAction=SaveForm", "FormID=&Title=Feedback&PortalID=0&Email=forms@example.com&FormDescription=Tell+us")
        admin.Post("cwadmin/admforms.aspx?DoAction=SaveForm", "FormID=&Title=Survey&PortalID=0&Email=forms@example.com&FormDescription=Hidden")
        Dim form As String = Q("SELECT FormID FROM Forms WHERE Title='Feedback'")
        ' One section, weight 1, that the questions below sit in.
        admin.Post("cwadmin/admforms.aspx?DoAction=SaveSection&PortalID=0", "FormID=" & form & "&SectionID=&Weight=1&SectionName=About+you")
        Dim section As String = Q("SELECT SectionID FROM FormSections")
        ' Question ids 701 and 702 are given, not left empty. The display form names its inputs
        ' after them, as Q701.
        admin.Post("cwadmin/admforms.aspx?DoAction=SaveQuestion&PortalID=0", "QuestionID=701&FormID=" & form & "&TypeID=SA&Weight=1&Mandatory=1&SectionID=" & section & "&Question=Your+name")
        admin.Post("cwadmin/admforms.aspx?DoAction=SaveQuestion&PortalID=0", "QuestionID=702&FormID=" & form & "&TypeID=YN&Weight=2&Mandatory=0&SectionID=" & section & "&Question=Like+it")
        ' The question list shows the second question.
        Assert.Contains("Like it", admin.Get("cwadmin/admforms.aspx?DoAction=ManageQuestions&FormID=" & form))
        ' MarkAvail is posted in the body for the Feedback form only.
        admin.Post("cwadmin/admforms.aspx?PortalID=0", "DoAction=MarkAvail&FormID=" & form)

        Dim gus As Browser = Member("gus")
        Dim html As String = gus.Get("forms.aspx")
        Assert.Contains("Feedback", html)
        ' Survey was never marked available, so members do not see it.
        Assert.DoesNotContain("Survey", html)
        ' The display form names its input after the question id given above.
        Assert.Contains("name=""Q701""", gus.Get("forms.aspx?DoAction=Display&FormID=" & form))
        ' A wrong rndNumber sends the member to the error page.
        gus.Post("forms.aspx?DoAction=Save", "FormID=" & form & "&Q701=Gus&Q702=1&rndNumber=nope")
        Assert.Contains("error.aspx", gus.Location)
        ' Nothing was stored by the refused post.
        Assert.Equal("0", Q("SELECT COUNT(*) FROM FormAnswers"))

        ' A submission as the form saves it, then read by the admin.
        For Each answer As String In {"1,701,'Gus'", "2,702,'1'"}
            ' Each tuple supplies AnswerID, QuestionID and Answer. All rows share the date, the
            ' form and Gus's UserID, so they make one submission.
            site.Scalar("INSERT INTO FormAnswers (AnswerID,QuestionID,Answer,SubmitDate,FormID,UserID) VALUES(" & answer & ",'2030-01-01'," & form & ",'" & Q("SELECT UserID FROM Members WHERE Username='gus'") & "')")
        Next
        ' The submission list names the member.
        html = admin.Get("cwadmin/admforms.aspx?DoAction=ViewSubmission")
        Assert.Contains(">gus<", html)
        ' Takes the first ViewSubmission link and stops at a quote or an encoded apostrophe
        ' (&#39;), so a link inside a JavaScript string ends where the string does. It is then
        ' HTML-decoded.
        Dim link As String = WebUtility.HtmlDecode(Regex.Match(html, "/cwadmin/admforms.aspx\?DoAction=ViewSubmission&(?:(?!&#39;)[^""'])+").Value)
        ' The submission page shows the question text next to the answers.
        Assert.Contains("Your name", admin.Get(link))
    End Sub

    <Fact>
    Public Sub ReviewsArePostedAndListedWithTheirAuthors()
        ' The review category, linked to module 36.
        Category(36101, 36, "Cameras")
        Dim admin As Browser = Member("admin")
        ' A rated, required question, not shared with other categories.
        admin.Post("cwadmin/admreviews.aspx?DoAction=SaveQuestion", "CatID=36101&QuestionID=&PortalID=0&Questions=Picture+quality&Custom=No&Rating=Yes&TextareaBox=0&Required=1&SharedQuestion=0")
        ' Read without a filter; the other review test deletes its own question so that this one
        ' finds only its own.
        Dim question As String = Q("SELECT QuestionID FROM UserReviewQuestions")
        Assert.Contains("Picture quality", admin.Get("cwadmin/admreviews.aspx?DoAction=ModifyQuestion&QuestionID=" & question & "&CatID=36101"))
        For Each who As String In {"hal", "ivy"}
            Dim b As Browser = Member(who)
            ' The post form names its answer field after the question id.
            Assert.Contains("name=""Question" & question & """", b.Get("reviews.aspx?DoAction=Post&CatID=36101"))
            ' Each answer field is paired with a matching Rating field that carries the star value
            ' 4.
            b.Post("reviews.aspx?DoAction=SaveReview", "CatID=36101&ListUnder=&ReviewTitle=Review+by+" & who & "&Question" & question & "=Sharp&Rating" & question & "=4")
            ' A saved review answers with a redirect carrying Posted=Y.
            Assert.Contains("Posted=Y", b.Location)
        Next
        ' A guest reads the category's reviews.
        Dim html As String = New Browser(site).Get("reviews.aspx?CatID=36101&ListUnder=0")
        ' Line breaks are removed because "." does not cross them. The lazy ".*?" reaches the
        ' first author line after hal's title, and that line must name hal.
        Assert.Matches("Review by hal.*?Posted by:</b> hal", html.Replace(vbCr, "").Replace(vbLf, ""))
        Assert.Contains("Posted by:</b> ivy", html)
        ' The admin's review list for the category shows the posts.
        Assert.Contains("Review by ivy", admin.Get("cwadmin/admreviews.aspx?DoAction=ModifyReview&CatID=36101"))
        ' At one row a page, both admin lists link to page 2, which shows the other row.
        admin.Post("cwadmin/admreviews.aspx?DoAction=SaveQuestion", "CatID=36101&QuestionID=&PortalID=0&Questions=Battery+life&Custom=No&Rating=Yes&TextareaBox=0&Required=1&SharedQuestion=0")
        ' Records per page set to 1.
        admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=992"), "SetupForm", New Dictionary(Of String, String) From {{"RecPerAPage", "1"}})
        ' The Finally block puts the value back to 20 even if an assertion fails, because the
        ' shared site keeps it for the other tests.
        Try
            For Each list As String In {"cwadmin/admreviews.aspx?PortalID=0", "cwadmin/admreviews.aspx?DoAction=ModifyReview&CatID=36101"}
                html = admin.Get(list)
                ' The page "2" link's HTML is appended, so one string covers both pages.
                html &= admin.Follow(html, "2")
                ' The review list must show both reviews, and the question list both questions.
                For Each row As String In If(list.Contains("ModifyReview"), {"Review by hal", "Review by ivy"}, {"Picture quality", "Battery life"})
                    Assert.Contains(row, html)
                Next
            Next
        Finally
            ' Restores the 20 records a page that the other paging tests expect.
            admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=992"), "SetupForm", New Dictionary(Of String, String) From {{"RecPerAPage", "20"}})
        End Try
    End Sub

    <Fact>
    Public Sub ReviewAnswersAreKeptWholeAndEveryPageShowsItsShare()
        Category(36102, 36, "Lenses")
        Dim admin As Browser = Member("admin")
        ' Options typed in while Custom is No leave no option rows behind, for a new question too.
        admin.Post("cwadmin/admreviews.aspx?DoAction=SaveQuestion", "CatID=36102&QuestionID=&PortalID=0&Questions=Sharpness&Custom=No&Rating=No&TextareaBox=0&Required=1&SharedQuestion=0&Option1=Leftover")
        ' No row with that option name was written.
        Assert.Equal("0", Q("SELECT COUNT(*) FROM UserReviewCustomOptions WHERE OptionName='Leftover'"))
        Dim question As String = Q("SELECT QuestionID FROM UserReviewQuestions WHERE Questions='Sharpness'")
        Try
            ' An answer holding the word Question is stored whole.
            Member("kim").Post("reviews.aspx?DoAction=SaveReview", "CatID=36102&ListUnder=&ReviewTitle=Fine&Question" & question & "=Sharp.+Question+is+the+price")
            ' The whole text came back, with nothing cut at that word.
            Assert.Equal("Sharp. Question is the price", Q("SELECT Answer FROM UserReviewAnswers WHERE QuestionID='" & question & "'"))
            ' 40 answers over the install's 20 a page: pages 1 and 2 show every one of them.
            site.Scalar("DELETE FROM UserReviewAnswers WHERE CatID=36102")
            For i As Integer = 1 To 40
                ' Forty answers "Lens note 01" to "Lens note 40" on ReviewIDs 91001 to 91040, all
                ' to the one question. The UserID is empty.
                site.Scalar("INSERT INTO UserReviewAnswers (ReviewID,AnswerID,CatID,QuestionID,Answer,Rating,UserID,PortalID) VALUES(" & (91000 + i) & "," & (91000 + i) & ",36102," & question & ",'Lens note " & i.ToString("00") & "',0,'',0)")
            Next
            Dim html As String = New Browser(site).Get("reviews.aspx?CatID=36102&ListUnder=0")
            ' More than 20 answers bring a second page link.
            Assert.Contains("Page=2", html)
            ' Page 2 is appended so the loop checks both pages together.
            html &= New Browser(site).Get("reviews.aspx?CatID=36102&ListUnder=0&Page=2")
            For i As Integer = 1 To 40
                ' Each note must appear whole in its own cell on one of the two pages.
                Assert.Contains("<td>Lens note " & i.ToString("00") & "</td>", html)
            Next
        Finally
            ' The other review test reads the one question it adds.
            site.Scalar("DELETE FROM UserReviewQuestions WHERE QuestionID='" & question & "'")
        End Try
    End Sub

    <Fact>
    Public Sub LibraryFilesAreUploadedDownloadedRatedAndApproved()
        ' The category type "Document" decides which file fields the form posts.
        Category(10101, 10, "Manuals", "Document")
        Dim jo As Browser = Member("jo")
        ' The form comes with a new FileID and an upload name made by the site.
        Dim html As String = jo.Get("library.aspx?DoAction=ModifyFile&CatID=10101")
        ' Next >> opens the uploader's box: its script hides the form's buttons by these ids first.
        Assert.Contains("id=""Next_>>""", html)
        ' In this id the "<<" appears HTML-encoded.
        Assert.Contains("id=""&lt;&lt;_Back""", html)
        Dim fileID As String = Regex.Match(html, "name=""FileID"" value=""(\d+)""").Groups(1).Value
        Dim upload As String = Regex.Match(html, "name=""FileName"" value=""([^""]+)""").Groups(1).Value
        ' The fields string is empty, so only the file part, Filedata, is sent, to the upload name
        ' given by the form.
        jo.PostFile("library_upload.aspx?FileName=" & upload & "&FileType=Text", "", "Filedata", "guide.txt", "Read me first")
        ' The stored file begins with the upload name; the first match in the library folder is
        ' taken.
        Dim saved As String = Path.GetFileName(Directory.GetFiles(Path.Combine(site.WorkDir, "site", "library"), upload & "*")(0))
        ' The save carries the FileID and upload name from the form; Field1 is the title shown in
        ' the list.
        jo.Post("library.aspx", "CatID=10101&DoAction=SaveFile&CatType=Document&FileID=" & fileID & "&NewRec=Y&FileName=" & upload & "&PortalID=0&Field1=User+Guide&Field3=How+to")
        Assert.Contains("Posted=Y", jo.Location)

        Dim kim As Browser = Member("kim")
        html = kim.Get("library.aspx?CatID=10101")
        Assert.Contains("User Guide", html)
        ' The uploader's username is shown in the list.
        Assert.Contains(">jo<", html)
        ' The download request counts the download and redirects to the stored file.
        kim.Get("library.aspx?DoAction=UpdateCount&DownloadFile=Yes&FileID=" & fileID)
        ' The redirect points into /library with the stored name.
        Assert.Equal("/library/" & saved, New Uri(kim.Location).AbsolutePath)
        Assert.Equal("Read me first", kim.Get(kim.Location))
        ' One download recorded.
        Assert.Equal("1", Q("SELECT Downloads FROM LibrariesFiles"))
        ' The first rating is accepted.
        Assert.Contains("Thank you", kim.Post("library.aspx?DoAction=SaveRate", "CatID=10101&FileID=" & fileID & "&UserRating=4"))
        ' A second rating by the same member is refused.
        Assert.Contains("already rated", kim.Post("library.aspx?DoAction=SaveRate", "CatID=10101&FileID=" & fileID & "&UserRating=1"))

        Dim admin As Browser = Member("admin")
        ' The DoAction in the body withdraws approval.
        admin.Post("cwadmin/admlibrary.aspx?PortalID=0", "DoAction=UnapproveFile&FileID=" & fileID)
        ' A file no longer approved is gone from the member's list.
        Assert.DoesNotContain("User Guide", kim.Get("library.aspx?CatID=10101"))
        admin.Post("cwadmin/admlibrary.aspx?PortalID=0", "DoAction=ApproveFile&FileID=" & fileID)
        ' After approval the admin edit form shows the title.
        Assert.Contains("value=""User Guide""", admin.Get("cwadmin/admlibrary.aspx?DoAction=ModifyFile&FileID=" & fileID & "&CatID=10101"))
        ' A saved file name is a name in the library folder.
        File.WriteAllText(Path.Combine(site.WorkDir, "site", "attachments", "libkeep.txt"), "keep")
        ' A file name that climbs into the attachments folder.
        jo.Post("library.aspx", "CatID=10101&DoAction=SaveFile&CatType=Document&NewRec=Y&FileName=../attachments/libkeep.txt&PortalID=0&Field1=Kept")
        ' Only the base name, "libkeep.txt", is stored, with the folder part dropped.
        Assert.Equal("libkeep.txt", Q("SELECT FileName FROM Uploads WHERE FileName LIKE '%libkeep.txt'"))
    End Sub

    <Fact>
    Public Sub LibraryAudioAndVideoPagesPlayTheirFiles()
        Category(10201, 10, "Music", "Audio")
        Category(10301, 10, "Movies", "Video")
        Dim jo As Browser = Member("jo"), saved As New List(Of String)
        ' Each entry holds the category id, the file type, the upload name and that type's own
        ' title fields.
        For Each item As String() In {New String() {"10201", "Audio", "tone.mp3", "Field1=Tone&Field2=Tests"}, New String() {"10301", "Video", "clip.flv", "Field1=Clip&Field3=Bars"}}
            Dim html As String = jo.Get("library.aspx?DoAction=ModifyFile&CatID=" & item(0))
            Dim upload As String = Regex.Match(html, "name=""FileName"" value=""([^""]+)""").Groups(1).Value
            ' Each file is uploaded under the type of its category.
            jo.PostFile("library_upload.aspx?FileName=" & upload & "&FileType=" & item(1), "", "Filedata", item(2), "media bytes")
            jo.Post("library.aspx", "DoAction=SaveFile&CatType=" & item(1) & "&NewRec=Y&PortalID=0&CatID=" & item(0) & "&FileID=" & Regex.Match(html, "name=""FileID"" value=""(\d+)""").Groups(1).Value & "&FileName=" & upload & "&" & item(3))
            ' The stored name starts with the upload name given by the form.
            saved.Add(Q("SELECT FileName FROM Uploads WHERE FileName LIKE '" & upload & "%'"))
        Next
        Dim kim As Browser = Member("kim")
        ' The list link holds "&amp;" between its parameters, and the regex matches it as written.
        Dim audio As String = Regex.Match(kim.Get("library.aspx?CatID=10201"), "library.aspx\?DoAction=ViewAudio&amp;FileID=(\d+)").Groups(1).Value
        ' The audio player is handed the plain path of the stored file.
        Assert.Contains("s2.addVariable(""file"",""/library/" & saved(0) & """);", kim.Get("library.aspx?DoAction=ViewAudio&FileID=" & audio))
        Dim video As String = Regex.Match(kim.Get("library.aspx?CatID=10301"), "library.aspx\?DoAction=ViewVideo&amp;FileID=(\d+)").Groups(1).Value
        ' The video player gets the path URL-encoded and lower-cased, so "/library/x.flv" reads
        ' "%2flibrary%2fx.flv".
        Assert.Contains("s1.addVariable(""file"",""" & WebUtility.UrlEncode("/library/" & saved(1)).ToLower() & """);", kim.Get("library.aspx?DoAction=ViewVideo&FileID=" & video))
        ' The stored video file is served from /library with the uploaded bytes.
        Assert.Equal("media bytes", kim.Get("library/" & saved(1)))
        ' A FileID with no row gives the not-found message.
        Assert.Contains("could not be found", kim.Get("library.aspx?DoAction=ViewVideo&FileID=12345"))
    End Sub

    <Fact>
    Public Sub ChatWindowsLoadTheScriptsTheyCall()
        Dim lea As Browser = Member("lea")
        ' The room window of the chat, and the visitor chat window of live support.
        For Each page As String In {"teleconference_ajax.aspx?DoAction=EnterChat&RoomID=0", "livesupport.aspx?DoAction=SaveUser&FName=Uma&Email=uma@example.com"}
            Dim html As String = lea.Get(page), scripts As String = ""
            ' Collects each script loaded by a root-relative src; the leading "/" is dropped
            ' before the request.
            For Each src As Match In Regex.Matches(html, "<script src=""/([^""]+)""")
                ' All the loaded scripts are joined into one text to search.
                scripts &= lea.Get(src.Groups(1).Value)
            Next
            ' Calls are taken from event attributes, "javascript:" links and line starts. A
            ' leading "return " is skipped and "if(" is excluded; names must have at least two
            ' characters.
            For Each called As Match In Regex.Matches(html, "(?:on\w+=""|javascript:|\n)(?:return )?(?!if\()([A-Za-z]\w+)\(")
                ' Every call found must have its "function name(" among the loaded scripts.
                Assert.Matches("function " & called.Groups(1).Value & "\(", scripts)
            Next
        Next
    End Sub

    <Fact>
    Public Sub TwoMembersChatInARoom()
        Dim admin As Browser = Member("admin")
        ' Both rooms are open to the same key list on portal 0.
        admin.Post("cwadmin/admchatrooms.aspx?DoAction=SaveRoom&PortalID=0", "RoomID=&RoomName=Lobby&Description=Hello&PortalIDs=|0|&Sel1=|1|,|2|,|3|,|4|")
        admin.Post("cwadmin/admchatrooms.aspx?DoAction=SaveRoom&PortalID=0", "RoomID=&RoomName=Cellar&Description=Quiet&PortalIDs=|0|&Sel1=|1|,|2|,|3|,|4|")
        Dim room As String = Q("SELECT RoomID FROM ChatRooms WHERE RoomName='Lobby'")
        Assert.Contains("Cellar", admin.Get("cwadmin/admchatrooms.aspx"))

        Dim lea As Browser = Member("lea"), max As Browser = Member("max")
        ' The room list links to entering the new room.
        Assert.Contains("EnterChat&amp;RoomID=" & room, lea.Get("teleconference_ajax.aspx"))
        lea.Get("teleconference_ajax.aspx?DoAction=EnterChat&RoomID=" & room)
        max.Get("teleconference_ajax.aspx?DoAction=EnterChat&RoomID=" & room)
        ' Both entries are counted.
        Assert.StartsWith("2 users online", max.Get("teleconference_ajax.aspx?DoAction=UserCount&RoomID=" & room))
        ' ToUserID ALL sends a message to the whole room.
        lea.Post("teleconference_ajax.aspx?DoAction=SaveMessage", "RoomID=" & room & "&ToUserID=ALL&Message=Hi+all")
        ' A UserID in ToUserID makes the message private to that member.
        max.Post("teleconference_ajax.aspx?DoAction=SaveMessage", "RoomID=" & room & "&ToUserID=" & Q("SELECT UserID FROM Members WHERE Username='lea'") & "&Message=Psst")
        Dim html As String = lea.Get("teleconference_ajax.aspx?DoAction=Messages&RoomID=" & room)
        ' The public message is shown with its sender's name.
        Assert.Contains("lea: Hi all", html)
        ' The private message names its sender.
        Assert.Contains("max sent a Private Message: Psst", html)
        ' The user list names Max.
        Assert.Contains(">max<", max.Get("teleconference_ajax.aspx?DoAction=Users&RoomID=" & room))
        ' Leaving the room posts a notice to it.
        max.Get("teleconference_ajax.aspx?DoAction=Logoff&RoomID=" & room)
        ' Lea's next poll shows the notice.
        Assert.Contains("max has left the chat.", lea.Get("teleconference_ajax.aspx?DoAction=Messages&RoomID=" & room))
        ' The count drops to one.
        Assert.StartsWith("1 users online", lea.Get("teleconference_ajax.aspx?DoAction=UserCount&RoomID=" & room))
    End Sub

    <Fact>
    Public Sub ChatRoomKeptForOtherKeysRefusesAMember()
        Dim admin As Browser = Member("admin")
        ' Sel1 holds only key 2.
        admin.Post("cwadmin/admchatrooms.aspx?DoAction=SaveRoom&PortalID=0", "RoomID=&RoomName=Boardroom&Description=Administrators+only&PortalIDs=|0|&Sel1=|2|")
        Dim room As String = Q("SELECT RoomID FROM ChatRooms WHERE RoomName='Boardroom'")
        Dim ivy As Browser = Member("ivy")
        ' Ivy is refused at the room list.
        Assert.Contains("do not have access", ivy.Get("teleconference_ajax.aspx"))
        ' Entering the room by its id is refused too.
        Assert.Contains("do not have access", ivy.Get("teleconference_ajax.aspx?DoAction=EnterChat&RoomID=" & room))
        ivy.Post("teleconference_ajax.aspx?DoAction=SaveMessage", "RoomID=" & room & "&ToUserID=ALL&Message=Hello")
        ' The refused message left no row in the room.
        Assert.Equal("0", Q("SELECT COUNT(*) FROM ChatMessages WHERE RoomID=" & room))
    End Sub

    <Fact>
    Public Sub VisitorAndOperatorTalkInLiveSupport()
        Dim admin As Browser = Member("admin")
        ' An operator must be an existing member's username.
        Dim html As String = admin.Post("cwadmin/admlivesupport.aspx?DoAction=SaveUser", "UserID=&Username=nobody&DisplayName=X&PortalIDs=|0|")
        Assert.Contains("Username does not exist.", html)
        ' The admin becomes an operator shown as Helpdesk.
        admin.Post("cwadmin/admlivesupport.aspx?DoAction=SaveUser", "UserID=&Username=admin&DisplayName=Helpdesk&PortalIDs=|0|")
        Assert.Contains("Helpdesk", admin.Get("cwadmin/admlivesupport.aspx?DoAction=Users"))
        Dim visitor As New Browser(site)
        ' With no operator online the visitor gets the email form.
        Assert.Contains("DoAction=SendEmail", visitor.Get("livesupport.aspx"))
        ' The email form reports that no address has been set.
        Assert.Contains("has not configured an email address", visitor.Post("livesupport.aspx?DoAction=SendEmail", "FName=Nia&Email=nia@example.com&Topic=Hi"))

        ' The operator goes online; the visitor's form then starts a chat.
        Assert.Contains("admlivesupport.aspx?DoAction=ShowRequests", admin.Get("cwadmin/admlivesupport.aspx"))
        ' The Refresh call puts the operator online.
        admin.Get("cwadmin/admlivesupport.aspx?DoAction=Refresh")
        html = visitor.Get("livesupport.aspx")
        ' With an operator online the page offers the chat login form instead.
        Assert.Contains("DoAction=Login", html)
        html = visitor.Post("livesupport.aspx?DoAction=Login", "FName=Nia&Email=nia@example.com&Topic=Printer")
        ' The login answer holds a SaveUser link, HTML-decoded before it is followed, and that
        ' page carries the ChatID.
        html = visitor.Get(WebUtility.HtmlDecode(Regex.Match(html, "livesupport.aspx\?DoAction=SaveUser[^""]*").Value))
        Dim chat As String = Regex.Match(html, "ChatID=(\d+)").Groups(1).Value
        ' Until an operator opens the chat, the visitor sees the waiting message.
        Assert.Contains("Waiting for an operator", visitor.Get("livesupport.aspx?DoAction=Messages&ChatID=" & chat))
        ' The request list, a frame of the online page, loads the script with the OpenWindow its Chat Now calls.
        html = WebUtility.HtmlDecode(admin.Get("cwadmin/admlivesupport.aspx?DoAction=ShowRequests"))
        Assert.Contains("Nia", html)
        Assert.Contains("/scripts/other/popup.js", html)
        Assert.Contains("OpenWindow('/cwadmin/livesupport.aspx?DoAction=OpenChat&ChatID=" & chat & "'", html)
        ' Opening the chat takes the request for the operator.
        admin.Get("cwadmin/livesupport.aspx?DoAction=OpenChat&ChatID=" & chat)
        admin.Post("cwadmin/admlivesupport.aspx?DoAction=SendMessage", "ChatID=" & chat & "&txtSend=How+can+I+help")
        visitor.Post("livesupport.aspx?DoAction=SendMessage", "ChatID=" & chat & "&txtSend=It+jams")
        Assert.Contains("How can I help", visitor.Get("livesupport.aspx?DoAction=Messages&ChatID=" & chat))
        ' The admin sees the visitor's line with the name in bold.
        Assert.Contains("<b>Nia:</b> It jams", admin.Get("cwadmin/admlivesupport.aspx?DoAction=Messages&ChatID=" & chat))
        ' Closing from the operator side ends the chat.
        admin.Get("cwadmin/admlivesupport.aspx?DoAction=LogoffChat&ChatID=" & chat)
        ' The visitor's next poll shows the closing notice.
        Assert.Contains("The operator has closed this chat session.", visitor.Get("livesupport.aspx?DoAction=Messages&ChatID=" & chat))
    End Sub

End Class

''' <summary>A browser's file upload: a multipart form of text fields and one file field (an empty file name sends none).</summary>
Partial Public Class Browser
    Public Function PostFile(ByVal page As String, ByVal fields As String, ByVal fileField As String, ByVal fileName As String, ByVal content As String, Optional ByVal contentType As String = "text/plain") As String
        ' The "N" format gives 32 hex digits, a boundary not found in the short test bodies.
        Dim boundary As String = "----b" & Guid.NewGuid().ToString("N")
        Dim body As New Text.StringBuilder()
        ' Fields use the same "a=b&c=d" form as the Post calls. Each becomes its own form-data
        ' part.
        For Each pair As String In fields.Split("&"c)
            ' An empty fields string splits into one empty pair, which is skipped, so only the
            ' file part is sent.
            If pair = "" Then Continue For
            ' The split stops at the first "=", so a value may itself contain "=". A pair without
            ' any "=" makes parts(1) throw.
            Dim parts() As String = pair.Split({"="c}, 2)
            ' UnescapeDataString leaves "+" alone, so values turn "+" into spaces first:
            ' "Learn+them" becomes "Learn them" and "%2f" becomes "/".
            body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & Uri.UnescapeDataString(parts(0)) & """" & vbCrLf & vbCrLf & Uri.UnescapeDataString(parts(1).Replace("+", " ")) & vbCrLf)
        Next
        ' The file part is always appended, with an empty filename when none is given. The closing
        ' boundary ends with "--".
        body.Append("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: " & contentType & vbCrLf & vbCrLf & content & vbCrLf & "--" & boundary & "--" & vbCrLf)
        ' Requests go to the loopback address on the site's port.
        Dim request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & mySite.SitePort & "/" & page), HttpWebRequest)
        request.Method = "POST"
        ' A redirect is not followed; its response body is returned, and Status holds the 3xx
        ' code.
        request.AllowAutoRedirect = False
        ' The browser's cookie container rides along, so the upload runs in its logged-in session.
        request.CookieContainer = myCookies
        request.ContentType = "multipart/form-data; boundary=" & boundary
        ' The body is sent as UTF-8.
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body.ToString())
        Using s As Stream = request.GetRequestStream()
            s.Write(bytes, 0, bytes.Length)
        End Using
        ' For a 4xx or 5xx answer, GetResponse throws a WebException, so Status is set only for
        ' the other statuses.
        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            Status = CInt(response.StatusCode)
            Using reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
End Class
