-- Tables and columns the portal (006), its installer (001) and its upgrade tool (002) read and write.
-- Each statement is run on its own: the installer splits this file at each GO marker in double brackets.
CREATE TABLE [AccessClasses] (
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[ClassName] [varchar] (255) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[KeyIDs] [varchar] (2000) NULL DEFAULT '',
	[PortalIDs] [varchar] (2000) NULL DEFAULT '',
	[PrivateClass] [int] NULL DEFAULT 0,
	[InDays] [int] NULL DEFAULT 0,
	[InSwitchTo] [bigint] NULL DEFAULT 0,
	[LoggedDays] [int] NULL DEFAULT 0,
	[LoggedSwitchTo] [bigint] NULL DEFAULT 0,
	[SortGroup] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [AccessKeys] (
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[KeyName] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Activities] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[ActivityID] [bigint] NULL DEFAULT 0,
	[ActType] [varchar] (255) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[ModuleID] [bigint] NULL DEFAULT 0,
	[Description] [text] NULL DEFAULT '',
	[IPAddress] [varchar] (255) NULL DEFAULT '',
	[UniqueID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Advertisements] (
	[AdID] [bigint] NULL DEFAULT 0,
	[SiteURL] [varchar] (255) NULL DEFAULT '',
	[TotalClicks] [int] NULL DEFAULT 0,
	[TotalExposures] [int] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[MaxClicks] [int] NULL DEFAULT 0,
	[MaxExposures] [int] NULL DEFAULT 0,
	[Status] [bit] NULL DEFAULT 0,
	[AdType] [varchar] (255) NULL DEFAULT '',
	[PageIDs] [varchar] (2000) NULL DEFAULT '',
	[StartDate] [datetime] NULL,
	[Description] [text] NULL DEFAULT '',
	[EndDate] [datetime] NULL,
	[CatIDs] [varchar] (2000) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[HTMLCode] [text] NULL DEFAULT '',
	[PortalIDs] [varchar] (2000) NULL DEFAULT '',
	[UseHTML] [bit] NULL DEFAULT 0,
	[ImageURL] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [AffiliatePaid] (
	[AffiliateID] [bigint] NULL DEFAULT 0,
	[InvoiceID] [bigint] NULL DEFAULT 0,
	[DatePaid] [datetime] NULL,
	[AmountPaid] [money] NULL DEFAULT 0,
	[PaidID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Alumni] (
	[AlumniID] [bigint] NULL DEFAULT 0,
	[Approved] [bit] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[City] [varchar] (255) NULL DEFAULT '',
	[County] [varchar] (255) NULL DEFAULT '',
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[Employer] [varchar] (255) NULL DEFAULT '',
	[FindAlum] [varchar] (255) NULL DEFAULT '',
	[FindFirstName] [varchar] (255) NULL DEFAULT '',
	[FindLastName] [varchar] (255) NULL DEFAULT '',
	[FirstName] [varchar] (255) NULL DEFAULT '',
	[JoinAlum] [bit] NULL DEFAULT 0,
	[LastAttended] [varchar] (255) NULL DEFAULT '',
	[LastName] [varchar] (255) NULL DEFAULT '',
	[MaidenName] [varchar] (255) NULL DEFAULT '',
	[Major] [varchar] (255) NULL DEFAULT '',
	[MessageMember] [varchar] (255) NULL DEFAULT '',
	[MyNews] [text] NULL DEFAULT '',
	[Occupation] [varchar] (255) NULL DEFAULT '',
	[PhoneNumber] [varchar] (255) NULL DEFAULT '',
	[ShareNews] [varchar] (255) NULL DEFAULT '',
	[State] [varchar] (255) NULL DEFAULT '',
	[StreetAddress] [varchar] (255) NULL DEFAULT '',
	[ZipCode] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ApprovalEmails] (
	[EmailID] [bigint] NULL DEFAULT 0,
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[FullName] [varchar] (255) NULL DEFAULT '',
	[Weight] [int] NULL DEFAULT 0,
	[ApproveID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Approvals] (
	[ApproveID] [bigint] NULL DEFAULT 0,
	[ChainName] [varchar] (255) NULL DEFAULT '',
	[ModuleIDs] [varchar] (2000) NULL DEFAULT '',
	[PortalIDs] [varchar] (2000) NULL DEFAULT '',
	[DatePosted] [datetime] NULL
)
[[GO]]
CREATE TABLE [ApprovalXML] (
	[XMLID] [bigint] NULL DEFAULT 0,
	[XMLData] [text] NULL DEFAULT '',
	[UniqueID] [bigint] NULL DEFAULT 0,
	[ModuleID] [bigint] NULL DEFAULT 0,
	[ApproveID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Articles] (
	[ArticleID] [bigint] NULL DEFAULT 0,
	[Headline] [varchar] (255) NULL DEFAULT '',
	[Author] [varchar] (255) NULL DEFAULT '',
	[Headline_Date] [datetime] NULL,
	[CatID] [bigint] NULL DEFAULT 0,
	[Summary] [text] NULL DEFAULT '',
	[Status] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[Article_URL] [varchar] (255) NULL DEFAULT '',
	[Source] [varchar] (255) NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Full_Article] [text] NULL DEFAULT '',
	[Related_Articles] [text] NULL DEFAULT '',
	[Visits] [int] NULL DEFAULT 0,
	[ISAPIURL] [varchar] (255) NULL DEFAULT '',
	[Meta_Description] [text] NULL DEFAULT '',
	[Meta_Keywords] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Associations] (
	[ModuleID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[UniqueID] [bigint] NULL DEFAULT 0,
	[AssociationID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [AuctionAds] (
	[AdID] [bigint] NULL DEFAULT 0,
	[CurrentBid] [money] NULL DEFAULT 0,
	[Title] [varchar] (255) NULL DEFAULT '',
	[EndDate] [datetime] NULL,
	[OldAd] [bit] NULL DEFAULT 0,
	[CatID] [bigint] NULL DEFAULT 0,
	[Description] [text] NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[AuctionID] [bigint] NULL DEFAULT 0,
	[Approved] [bit] NULL DEFAULT 0,
	[BidIncrease] [money] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[Visits] [int] NULL DEFAULT 0,
	[LinkID] [bigint] NULL DEFAULT 0,
	[MaxBid] [money] NULL DEFAULT 0,
	[TotalBids] [int] NULL DEFAULT 0,
	[BidUserID] [varchar] (50) NULL DEFAULT '',
	[Quantity] [int] NULL DEFAULT 0,
	[StartBid] [money] NULL DEFAULT 0,
	[AuctionLogo] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [AuctionFeedback] (
	[ToUserID] [varchar] (50) NULL DEFAULT '',
	[Rating] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Blog] (
	[BlogID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[BlogName] [varchar] (255) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[EmailReply] [bit] NULL DEFAULT 0,
	[Message] [text] NULL DEFAULT '',
	[TotalBlogs] [int] NULL DEFAULT 0,
	[Comments] [bit] NULL DEFAULT 0,
	[Hits] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [BusinessListings] (
	[BusinessID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[BusinessName] [varchar] (255) NULL DEFAULT '',
	[LinkID] [bigint] NULL DEFAULT 0,
	[SiteURL] [varchar] (255) NULL DEFAULT '',
	[Approved] [bit] NULL DEFAULT 0,
	[ContactEmail] [varchar] (255) NULL DEFAULT '',
	[Visits] [int] NULL DEFAULT 0,
	[CatID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[Description] [text] NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[ZipCode] [varchar] (255) NULL DEFAULT '',
	[Address] [varchar] (255) NULL DEFAULT '',
	[PhoneNumber] [varchar] (255) NULL DEFAULT '',
	[City] [varchar] (255) NULL DEFAULT '',
	[Country] [varchar] (255) NULL DEFAULT '',
	[FaxNumber] [varchar] (255) NULL DEFAULT '',
	[State] [varchar] (255) NULL DEFAULT '',
	[AlbumID] [bigint] NULL DEFAULT 0,
	[FullDescription] [text] NULL DEFAULT '',
	[ClaimID] [bigint] NULL DEFAULT 0,
	[Categories] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Categories] (
	[CatID] [bigint] NULL DEFAULT 0,
	[ListUnder] [bigint] NULL DEFAULT 0,
	[CategoryName] [varchar] (255) NULL DEFAULT '',
	[Sharing] [bit] NULL DEFAULT 0,
	[CatType] [varchar] (255) NULL DEFAULT '',
	[WriteKeys] [varchar] (2000) NULL DEFAULT '',
	[AccessHide] [int] NULL DEFAULT 0,
	[Weight] [int] NULL DEFAULT 0,
	[ManageKeys] [varchar] (2000) NULL DEFAULT '',
	[AccessKeys] [varchar] (2000) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[WriteHide] [int] NULL DEFAULT 0,
	[HasSubs] [bit] NULL DEFAULT 0,
	[Moderator] [varchar] (255) NULL DEFAULT '',
	[ExcPortalSecurity] [int] NULL DEFAULT 0,
	[Keywords] [text] NULL DEFAULT '',
	[SEODescription] [text] NULL DEFAULT '',
	[SEOPageTitle] [varchar] (255) NULL DEFAULT '',
	[ShowList] [bit] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [CategoriesModules] (
	[CatID] [bigint] NULL DEFAULT 0,
	[ModuleID] [bigint] NULL DEFAULT 0,
	[UniqueID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [CategoriesPages] (
	[CatID] [bigint] NULL DEFAULT 0,
	[ModuleID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[PageText] [text] NULL DEFAULT '',
	[UniqueID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [CategoriesPortals] (
	[CatID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[UniqueID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [CAuction] (
	[AuctionID] [bigint] NULL DEFAULT 0,
	[CurrentBid] [money] NULL DEFAULT 0,
	[Title] [varchar] (255) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[Approved] [bit] NULL DEFAULT 0,
	[CatID] [bigint] NULL DEFAULT 0,
	[OldAd] [bit] NULL DEFAULT 0,
	[StartDate] [datetime] NULL,
	[BidIncrease] [money] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[TotalBids] [int] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[EndDate] [datetime] NULL,
	[MaxBid] [money] NULL DEFAULT 0,
	[ReserveBid] [money] NULL DEFAULT 0,
	[StartBid] [money] NULL DEFAULT 0,
	[Visits] [int] NULL DEFAULT 0,
	[BidUserID] [varchar] (50) NULL DEFAULT '',
	[AuctionLogo] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ChatMessages] (
	[Message] [text] NULL DEFAULT '',
	[FromUserID] [varchar] (50) NULL DEFAULT '',
	[ToUserID] [varchar] (100) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[MessageID] [bigint] NULL DEFAULT 0,
	[RoomID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [ChatRooms] (
	[RoomName] [varchar] (255) NULL DEFAULT '',
	[RoomID] [bigint] NULL DEFAULT 0,
	[AccessKeys] [varchar] (2000) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[PortalIDs] [varchar] (2000) NULL DEFAULT '',
	[DatePosted] [datetime] NULL
)
[[GO]]
CREATE TABLE [ClassifiedsAds] (
	[AdID] [bigint] NULL DEFAULT 0,
	[Title] [varchar] (255) NULL DEFAULT '',
	[LinkID] [bigint] NULL DEFAULT 0,
	[Price] [money] NULL DEFAULT 0,
	[SoldOut] [bit] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[Approved] [bit] NULL DEFAULT 0,
	[CatID] [bigint] NULL DEFAULT 0,
	[Description] [text] NULL DEFAULT '',
	[EndDate] [datetime] NULL,
	[SoldUserID] [varchar] (50) NULL DEFAULT '',
	[Visits] [int] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[SoldDate] [datetime] NULL,
	[Quantity] [int] NULL DEFAULT 0,
	[ClassifiedLogo] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ClassifiedsFeedback] (
	[Rating] [int] NULL DEFAULT 0,
	[ToUserID] [varchar] (50) NULL DEFAULT '',
	[AdID] [bigint] NULL DEFAULT 0,
	[BORS] [varchar] (255) NULL DEFAULT '',
	[Message] [text] NULL DEFAULT '',
	[FromUserID] [varchar] (50) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[FeedbackID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Comments] (
	[UniqueID] [bigint] NULL DEFAULT 0,
	[ModuleID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[Message] [text] NULL DEFAULT '',
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[Stars] [int] NULL DEFAULT 0,
	[FullName] [varchar] (255) NULL DEFAULT '',
	[IPAddress] [varchar] (255) NULL DEFAULT '',
	[Username] [varchar] (255) NULL DEFAULT '',
	[TotalComments] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [ContentRotator] (
	[ContentID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[HTMLContent] [text] NULL DEFAULT '',
	[ZoneID] [bigint] NULL DEFAULT 0,
	[CatIDs] [varchar] (2000) NULL DEFAULT '',
	[PageIDs] [varchar] (2000) NULL DEFAULT '',
	[PortalIDs] [varchar] (2000) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [CustomFieldOptions] (
	[OptionID] [bigint] NULL DEFAULT 0,
	[FieldID] [bigint] NULL DEFAULT 0,
	[OptionName] [varchar] (255) NULL DEFAULT '',
	[Weight] [int] NULL DEFAULT 0,
	[OptionValue] [varchar] (255) NULL DEFAULT '',
	[Price] [money] NULL DEFAULT 0,
	[RecurringPrice] [money] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [CustomFields] (
	[FieldID] [bigint] NULL DEFAULT 0,
	[FieldName] [varchar] (255) NULL DEFAULT '',
	[Weight] [int] NULL DEFAULT 0,
	[ModuleIDs] [varchar] (2000) NULL DEFAULT '',
	[AnswerType] [varchar] (255) NULL DEFAULT '',
	[PortalIDs] [varchar] (2000) NULL DEFAULT '',
	[Required] [bit] NULL DEFAULT 0,
	[UniqueIDs] [varchar] (2000) NULL DEFAULT '',
	[SectionID] [bigint] NULL DEFAULT 0,
	[FieldType] [varchar] (255) NULL DEFAULT '',
	[Searchable] [bit] NULL DEFAULT 0,
	[ListUnder] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [CustomFieldUsers] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[ModuleID] [bigint] NULL DEFAULT 0,
	[FieldValue] [text] NULL DEFAULT '',
	[UniqueID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[FieldID] [bigint] NULL DEFAULT 0,
	[UserFieldID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [CustomSections] (
	[SectionID] [bigint] NULL DEFAULT 0,
	[SectionName] [varchar] (255) NULL DEFAULT '',
	[SectionText] [text] NULL DEFAULT '',
	[Weight] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [DiscountSystem] (
	[PriceOff] [money] NULL DEFAULT 0,
	[DiscountID] [bigint] NULL DEFAULT 0,
	[PriceType] [int] NULL DEFAULT 0,
	[Disclaimer] [text] NULL DEFAULT '',
	[LabelText] [varchar] (255) NULL DEFAULT '',
	[Quantity] [int] NULL DEFAULT 0,
	[DiscountCode] [varchar] (255) NULL DEFAULT '',
	[ExpireDate] [datetime] NULL,
	[CompanyName] [varchar] (255) NULL DEFAULT '',
	[ShowWeb] [bit] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[CatID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[Visits] [int] NULL DEFAULT 0,
	[City] [varchar] (255) NULL DEFAULT '',
	[State] [varchar] (255) NULL DEFAULT '',
	[PostalCode] [varchar] (255) NULL DEFAULT '',
	[Country] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ELearnCourses] (
	[CourseName] [varchar] (255) NULL DEFAULT '',
	[CourseID] [bigint] NULL DEFAULT 0,
	[Credits] [int] NULL DEFAULT 0,
	[Instructor] [varchar] (255) NULL DEFAULT '',
	[CatID] [bigint] NULL DEFAULT 0,
	[EndDate] [datetime] NULL,
	[StartDate] [datetime] NULL,
	[PortalID] [bigint] NULL DEFAULT 0,
	[CreateDate] [datetime] NULL
)
[[GO]]
CREATE TABLE [ELearnExamGrades] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[ExamID] [bigint] NULL DEFAULT 0,
	[Approved] [bit] NULL DEFAULT 0,
	[Grade] [varchar] (255) NULL DEFAULT '',
	[UserNotes] [text] NULL DEFAULT '',
	[GradeID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [ELearnExamQuestions] (
	[QuestionID] [bigint] NULL DEFAULT 0,
	[QuestionNo] [int] NULL DEFAULT 0,
	[QuestionType] [varchar] (255) NULL DEFAULT '',
	[QuestionHeader] [text] NULL DEFAULT '',
	[Answer1] [varchar] (255) NULL DEFAULT '',
	[Answer2] [varchar] (255) NULL DEFAULT '',
	[Answer3] [varchar] (255) NULL DEFAULT '',
	[Answer4] [varchar] (255) NULL DEFAULT '',
	[Answer5] [varchar] (255) NULL DEFAULT '',
	[ExamID] [bigint] NULL DEFAULT 0,
	[QuestionFooter] [text] NULL DEFAULT '',
	[RightAnswer] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ELearnExams] (
	[ExamID] [bigint] NULL DEFAULT 0,
	[ExamName] [varchar] (255) NULL DEFAULT '',
	[CourseID] [bigint] NULL DEFAULT 0,
	[EndDate] [datetime] NULL,
	[StartDate] [datetime] NULL,
	[Description] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ELearnExamUsers] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[CorrectAnswer] [int] NULL DEFAULT 0,
	[ExamID] [bigint] NULL DEFAULT 0,
	[Answer] [text] NULL DEFAULT '',
	[EUserID] [bigint] NULL DEFAULT 0,
	[QuestionID] [bigint] NULL DEFAULT 0,
	[QuestionNo] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [ELearnHomeUsers] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[HomeID] [bigint] NULL DEFAULT 0,
	[HUserID] [bigint] NULL DEFAULT 0,
	[HomeNotes] [text] NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[Approved] [bit] NULL DEFAULT 0,
	[Grade] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ELearnHomework] (
	[DueDate] [datetime] NULL,
	[HomeID] [bigint] NULL DEFAULT 0,
	[CourseID] [bigint] NULL DEFAULT 0,
	[HWTitle] [varchar] (255) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ELearnStudents] (
	[Active] [bit] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[StudentID] [bigint] NULL DEFAULT 0,
	[CourseID] [bigint] NULL DEFAULT 0,
	[DateEnrolled] [datetime] NULL,
	[UserNotes] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [EmailTemplates] (
	[TemplateID] [bigint] NULL DEFAULT 0,
	[TemplateName] [varchar] (255) NULL DEFAULT '',
	[EmailSubject] [varchar] (255) NULL DEFAULT '',
	[EmailBody] [text] NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL
)
[[GO]]
CREATE TABLE [EventCalendar] (
	[EventID] [bigint] NULL DEFAULT 0,
	[EventDate] [datetime] NULL,
	[BegTime] [datetime] NULL,
	[EndTime] [datetime] NULL,
	[LinkID] [bigint] NULL DEFAULT 0,
	[Notes] [text] NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[Shared] [bit] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Approved] [bit] NULL DEFAULT 0,
	[Subject] [varchar] (255) NULL DEFAULT '',
	[Hits] [int] NULL DEFAULT 0,
	[TypeID] [bigint] NULL DEFAULT 0,
	[Duration] [int] NULL DEFAULT 0,
	[Recurring] [int] NULL DEFAULT 0,
	[RecurringCycle] [varchar] (255) NULL DEFAULT '',
	[ImageFile] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [EventTypes] (
	[TypeID] [bigint] NULL DEFAULT 0,
	[TypeName] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[AccessKeys] [varchar] (2000) NULL DEFAULT '',
	[WriteKeys] [varchar] (2000) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [FAQ] (
	[FAQID] [bigint] NULL DEFAULT 0,
	[Weight] [int] NULL DEFAULT 0,
	[Question] [text] NULL DEFAULT '',
	[CatID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[Answer] [text] NULL DEFAULT '',
	[DatePosted] [datetime] NULL
)
[[GO]]
CREATE TABLE [Favorites] (
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[PageTitle] [varchar] (255) NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[PageURL] [varchar] (255) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[LastAccessed] [datetime] NULL
)
[[GO]]
CREATE TABLE [FormAnswers] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Answer] [text] NULL DEFAULT '',
	[FormID] [bigint] NULL DEFAULT 0,
	[QuestionID] [bigint] NULL DEFAULT 0,
	[AnswerID] [bigint] NULL DEFAULT 0,
	[SubmitDate] [datetime] NULL
)
[[GO]]
CREATE TABLE [FormOptions] (
	[OptionValue] [varchar] (255) NULL DEFAULT '',
	[QuestionID] [bigint] NULL DEFAULT 0,
	[OptionID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [FormQuestions] (
	[QuestionID] [bigint] NULL DEFAULT 0,
	[TypeID] [varchar] (100) NULL DEFAULT '',
	[Weight] [int] NULL DEFAULT 0,
	[FormID] [bigint] NULL DEFAULT 0,
	[Question] [text] NULL DEFAULT '',
	[SectionID] [bigint] NULL DEFAULT 0,
	[Mandatory] [bit] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Forms] (
	[FormID] [bigint] NULL DEFAULT 0,
	[Title] [varchar] (255) NULL DEFAULT '',
	[Available] [bit] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[PortalID] [bigint] NULL DEFAULT 0,
	[CompletionURL] [varchar] (255) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[Email] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [FormSections] (
	[SectionID] [bigint] NULL DEFAULT 0,
	[Weight] [int] NULL DEFAULT 0,
	[SectionName] [varchar] (255) NULL DEFAULT '',
	[FormID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [ForumsMessages] (
	[TopicID] [bigint] NULL DEFAULT 0,
	[Subject] [varchar] (255) NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Message] [text] NULL DEFAULT '',
	[ReplyID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[CatID] [bigint] NULL DEFAULT 0,
	[EmailReply] [bit] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[Counter] [int] NULL DEFAULT 0,
	[Hits] [int] NULL DEFAULT 0,
	[ExpireDate] [datetime] NULL
)
[[GO]]
CREATE TABLE [FriendsList] (
	[AddedUserID] [varchar] (50) NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Approved] [bit] NULL DEFAULT 0,
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY
)
[[GO]]
CREATE TABLE [GalleryPhotos] (
	[PhotoID] [bigint] NULL DEFAULT 0,
	[Approved] [bit] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[RatingUsers] [int] NULL DEFAULT 0,
	[Caption] [varchar] (255) NULL DEFAULT '',
	[TotalRatings] [int] NULL DEFAULT 0,
	[FileName] [varchar] (255) NULL DEFAULT '',
	[CatID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Games] (
	[GameName] [varchar] (255) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[GameID] [bigint] NULL DEFAULT 0,
	[ImageFile] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [GroupLists] (
	[ListName] [varchar] (255) NULL DEFAULT '',
	[ListID] [bigint] NULL DEFAULT 0,
	[Description] [text] NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[UserID] [varchar] (50) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [GroupListsUsers] (
	[ListID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[ListUserID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[Status] [bit] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Guestbook] (
	[DatePosted] [datetime] NULL,
	[EntryID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[Message] [text] NULL DEFAULT '',
	[SiteURL] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Invoices] (
	[InvoiceID] [bigint] NULL DEFAULT 0,
	[OrderStatus] [int] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[inCart] [bit] NULL DEFAULT 0,
	[OrderDate] [datetime] NULL,
	[PortalID] [bigint] NULL DEFAULT 0,
	[DatePaid] [datetime] NULL,
	[DiscountCode] [varchar] (255) NULL DEFAULT '',
	[isRecurring] [bit] NULL DEFAULT 0,
	[AffiliateID] [bigint] NULL DEFAULT 0,
	[PaymentMethod] [varchar] (255) NULL DEFAULT '',
	[RecurringID] [varchar] (100) NULL DEFAULT '',
	[TransactionID] [varchar] (100) NULL DEFAULT '',
	[Tax] [money] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Invoices_Products] (
	[Quantity] [int] NULL DEFAULT 0,
	[RecurringPrice] [money] NULL DEFAULT 0,
	[UnitPrice] [money] NULL DEFAULT 0,
	[InvoiceProductID] [bigint] NULL DEFAULT 0,
	[ProductID] [bigint] NULL DEFAULT 0,
	[ModuleID] [bigint] NULL DEFAULT 0,
	[ProductName] [varchar] (255) NULL DEFAULT '',
	[Handling] [money] NULL DEFAULT 0,
	[RecurringCycle] [varchar] (255) NULL DEFAULT '',
	[LinkID] [bigint] NULL DEFAULT 0,
	[InvoiceID] [bigint] NULL DEFAULT 0,
	[AffiliateRecurringPrice] [money] NULL DEFAULT 0,
	[AffiliateUnitPrice] [money] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[ExcludeAffiliate] [bit] NULL DEFAULT 0,
	[isRecurring] [bit] NULL DEFAULT 0,
	[Mall_ProductName] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ISAPI] (
	[ISAPIURL] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[ModuleID] [bigint] NULL DEFAULT 0,
	[UniqueID] [bigint] NULL DEFAULT 0,
	[ViewPage] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [JobListCompanies] (
	[CompanyID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[CompanyName] [varchar] (255) NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[Address1] [varchar] (255) NULL DEFAULT '',
	[Address2] [varchar] (255) NULL DEFAULT '',
	[City] [varchar] (255) NULL DEFAULT '',
	[State] [varchar] (255) NULL DEFAULT '',
	[PostalCode] [varchar] (255) NULL DEFAULT '',
	[Country] [varchar] (255) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[Employees] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [JobListings] (
	[JobID] [bigint] NULL DEFAULT 0,
	[JobTitle] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[Visits] [int] NULL DEFAULT 0,
	[CompanyID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[TitleID] [bigint] NULL DEFAULT 0,
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[JobType] [varchar] (255) NULL DEFAULT '',
	[Salary] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [JobListResumes] (
	[PortalID] [bigint] NULL DEFAULT 0,
	[ResumeID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[ViewAble] [bit] NULL DEFAULT 0,
	[JobTitle1] [varchar] (255) NULL DEFAULT '',
	[JobTitle2] [varchar] (255) NULL DEFAULT '',
	[JobTitle3] [varchar] (255) NULL DEFAULT '',
	[JobTitle4] [varchar] (255) NULL DEFAULT '',
	[JobTitle5] [varchar] (255) NULL DEFAULT '',
	[ResumeText] [text] NULL DEFAULT '',
	[DatePosted] [datetime] NULL
)
[[GO]]
CREATE TABLE [JobListTitles] (
	[TitleName] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[TitleID] [bigint] NULL DEFAULT 0,
	[PageText] [text] NULL DEFAULT '',
	[ViewKeys] [varchar] (2000) NULL DEFAULT '',
	[PostKeys] [varchar] (2000) NULL DEFAULT '',
	[ApplyKeys] [varchar] (2000) NULL DEFAULT '',
	[ManageKeys] [varchar] (2000) NULL DEFAULT '',
	[ViewHide] [int] NULL DEFAULT 0,
	[PostHide] [int] NULL DEFAULT 0,
	[ApplyHide] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [LibrariesFiles] (
	[Field1] [varchar] (255) NULL DEFAULT '',
	[Downloads] [int] NULL DEFAULT 0,
	[FileID] [bigint] NULL DEFAULT 0,
	[Field4] [varchar] (255) NULL DEFAULT '',
	[Field3] [varchar] (255) NULL DEFAULT '',
	[Field2] [varchar] (255) NULL DEFAULT '',
	[Approved] [bit] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[CatID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[eDownload] [bit] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [LibraryRatings] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[FileID] [bigint] NULL DEFAULT 0,
	[RateID] [bigint] NULL DEFAULT 0,
	[UserRating] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [LinksWebsites] (
	[LinkID] [bigint] NULL DEFAULT 0,
	[LinkName] [varchar] (255) NULL DEFAULT '',
	[Approved] [bit] NULL DEFAULT 0,
	[LinkURL] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[CatID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[Description] [text] NULL DEFAULT '',
	[Visits] [int] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[UniqueID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [LiveChat] (
	[ChatID] [bigint] NULL DEFAULT 0,
	[EndChat] [bit] NULL DEFAULT 0,
	[FirstName] [varchar] (255) NULL DEFAULT '',
	[Requesting] [bit] NULL DEFAULT 0,
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[Question] [text] NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[OperatorID] [bigint] NULL DEFAULT 0,
	[DateTime] [datetime] NULL
)
[[GO]]
CREATE TABLE [LiveChatLogs] (
	[ChatID] [bigint] NULL DEFAULT 0,
	[Message] [text] NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[LogID] [bigint] NULL DEFAULT 0,
	[DateTime] [datetime] NULL
)
[[GO]]
CREATE TABLE [LiveChatUsers] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[DisplayName] [varchar] (255) NULL DEFAULT '',
	[isOnline] [bit] NULL DEFAULT 0,
	[PortalIDs] [varchar] (2000) NULL DEFAULT '',
	[DatePosted] [datetime] NULL
)
[[GO]]
CREATE TABLE [MatchMaker] (
	[PortalID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Approved] [bit] NULL DEFAULT 0,
	[Views] [int] NULL DEFAULT 0,
	[AboutMe] [text] NULL DEFAULT '',
	[AboutMyMatch] [text] NULL DEFAULT '',
	[ProfileID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[EnableMatch] [int] NULL DEFAULT 0,
	[EnableComment] [int] NULL DEFAULT 0,
	[FileCount] [int] NULL DEFAULT 0,
	[FileName] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Members] (
	[Username] [varchar] (255) NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[Deleted] [bit] NULL DEFAULT 0,
	[Active] [bit] NULL DEFAULT 0,
	[City] [varchar] (255) NULL DEFAULT '',
	[State] [varchar] (255) NULL DEFAULT '',
	[AffiliateID] [bigint] NULL DEFAULT 0,
	[Male] [bit] NULL DEFAULT 0,
	[FirstName] [varchar] (255) NULL DEFAULT '',
	[LastName] [varchar] (255) NULL DEFAULT '',
	[LastLogin] [datetime] NULL,
	[BirthDate] [datetime] NULL,
	[CreateDate] [datetime] NULL,
	[ReferralID] [bigint] NULL DEFAULT 0,
	[ZipCode] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[AccessKeys] [varchar] (2000) NULL DEFAULT '',
	[PayPal] [varchar] (255) NULL DEFAULT '',
	[AccessClass] [bigint] NULL DEFAULT 0,
	[Password] [varchar] (255) NULL DEFAULT '',
	[Country] [varchar] (255) NULL DEFAULT '',
	[ApproveFriends] [varchar] (255) NULL DEFAULT '',
	[PhoneNumber] [varchar] (255) NULL DEFAULT '',
	[WHMCS_Id] [varchar] (100) NULL DEFAULT '',
	[StreetAddress] [varchar] (255) NULL DEFAULT '',
	[PasswordResetID] [varchar] (100) NULL DEFAULT '',
	[SkinFolder] [varchar] (255) NULL DEFAULT '',
	[UserPoints] [int] NULL DEFAULT 0,
	[vTigerID] [varchar] (100) NULL DEFAULT '',
	[AffiliatePaid] [datetime] NULL,
	[CustomerID] [varchar] (100) NULL DEFAULT '',
	[Lang] [varchar] (255) NULL DEFAULT '',
	[Secret_Answer] [varchar] (255) NULL DEFAULT '',
	[Secret_Question] [varchar] (255) NULL DEFAULT '',
	[IPAddress] [varchar] (255) NULL DEFAULT '',
	[UserNotes] [text] NULL DEFAULT '',
	[vTigerLead] [bit] NULL DEFAULT 0,
	[PasswordResetDate] [datetime] NULL,
	[WebsiteURL] [varchar] (255) NULL DEFAULT '',
	[AsteriskExt] [varchar] (255) NULL DEFAULT '',
	[ClassChanged] [datetime] NULL,
	[FileName] [varchar] (255) NULL DEFAULT '',
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[StreetNumber] [varchar] (255) NULL DEFAULT '',
	[Counter] [int] NULL DEFAULT 0,
	[PCRID] [varchar] (100) NULL DEFAULT '',
	[SugarID] [varchar] (100) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Messenger] (
	[ToUserID] [varchar] (50) NULL DEFAULT '',
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[ReadNew] [int] NULL DEFAULT 0,
	[DateSent] [datetime] NULL,
	[FromUserID] [varchar] (50) NULL DEFAULT '',
	[Counter] [int] NULL DEFAULT 0,
	[ExpireDate] [datetime] NULL,
	[Message] [text] NULL DEFAULT '',
	[Subject] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [MessengerBlocked] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[FromUserID] [varchar] (50) NULL DEFAULT '',
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY
)
[[GO]]
CREATE TABLE [MessengerSent] (
	[FromUserID] [varchar] (50) NULL DEFAULT '',
	[DateSent] [datetime] NULL,
	[ToUserID] [varchar] (50) NULL DEFAULT '',
	[ExpireDate] [datetime] NULL,
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[Message] [text] NULL DEFAULT '',
	[Subject] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ModulesNPages] (
	[ModuleID] [bigint] NULL DEFAULT 0,
	[LinkText] [varchar] (255) NULL DEFAULT '',
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[Activated] [bit] NULL DEFAULT 0,
	[Enable] [bit] NULL DEFAULT 0,
	[UserPageName] [varchar] (255) NULL DEFAULT '',
	[MenuID] [bigint] NULL DEFAULT 0,
	[PageID] [bigint] NULL DEFAULT 0,
	[PageText] [text] NULL DEFAULT '',
	[Weight] [int] NULL DEFAULT 0,
	[EditKeys] [varchar] (2000) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[AccessKeys] [varchar] (2000) NULL DEFAULT '',
	[Keywords] [text] NULL DEFAULT '',
	[AdminPageName] [varchar] (255) NULL DEFAULT '',
	[TargetWindow] [varchar] (255) NULL DEFAULT '',
	[Visits] [int] NULL DEFAULT 0,
	[PageTitle] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [News] (
	[NewsID] [bigint] NULL DEFAULT 0,
	[Topic] [varchar] (255) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[PortalID] [bigint] NULL DEFAULT 0,
	[Headline] [varchar] (255) NULL DEFAULT '',
	[DisplayType] [varchar] (255) NULL DEFAULT '',
	[Message] [text] NULL DEFAULT '',
	[ExpireDate] [datetime] NULL,
	[Picture] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Newsletters] (
	[LetterID] [bigint] NULL DEFAULT 0,
	[NewsletName] [varchar] (255) NULL DEFAULT '',
	[PortalIDs] [varchar] (2000) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[JoinKeys] [varchar] (2000) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [NewslettersSent] (
	[SentID] [bigint] NULL DEFAULT 0,
	[DateSent] [datetime] NULL,
	[EmailSubject] [varchar] (255) NULL DEFAULT '',
	[AccessKey] [varchar] (255) NULL DEFAULT '',
	[LetterID] [bigint] NULL DEFAULT 0,
	[EmailBody] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [NewslettersUsers] (
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[LetterID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[NUserID] [bigint] NULL DEFAULT 0,
	[NewsLetID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [OnlineUsers] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[isChatting] [bit] NULL DEFAULT 0,
	[Location] [varchar] (255) NULL DEFAULT '',
	[LastActive] [datetime] NULL,
	[RoomID] [bigint] NULL DEFAULT 0,
	[LoginTime] [datetime] NULL,
	[CurrentStatus] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [PageStats] (
	[PageViews] [int] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[StatDate] [datetime] NULL,
	[UniqueViews] [int] NULL DEFAULT 0,
	[TotalCount] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [PhotoAlbums] (
	[AlbumName] [varchar] (255) NULL DEFAULT '',
	[AlbumID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[SharedAlbum] [int] NULL DEFAULT 0,
	[Description] [text] NULL DEFAULT '',
	[Password] [varchar] (255) NULL DEFAULT '',
	[FileName] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [PNQOptions] (
	[PollID] [bigint] NULL DEFAULT 0,
	[SelectedCount] [int] NULL DEFAULT 0,
	[OptionID] [bigint] NULL DEFAULT 0,
	[PollOption] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [PNQQuestions] (
	[PollID] [bigint] NULL DEFAULT 0,
	[EndDate] [datetime] NULL,
	[StartDate] [datetime] NULL,
	[Question] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [PortalPages] (
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[PortalID] [bigint] NULL DEFAULT 0,
	[Activated] [bit] NULL DEFAULT 0,
	[LinkText] [varchar] (255) NULL DEFAULT '',
	[MenuID] [bigint] NULL DEFAULT 0,
	[PageID] [bigint] NULL DEFAULT 0,
	[UserPageName] [varchar] (255) NULL DEFAULT '',
	[Enable] [bit] NULL DEFAULT 0,
	[PageText] [text] NULL DEFAULT '',
	[Weight] [int] NULL DEFAULT 0,
	[Description] [text] NULL DEFAULT '',
	[Keywords] [text] NULL DEFAULT '',
	[PageTitle] [varchar] (255) NULL DEFAULT '',
	[PortalIDs] [varchar] (2000) NULL DEFAULT '',
	[TargetWindow] [varchar] (255) NULL DEFAULT '',
	[Visits] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Portals] (
	[PortalID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[PortalTitle] [varchar] (255) NULL DEFAULT '',
	[DomainName] [varchar] (255) NULL DEFAULT '',
	[CatID] [bigint] NULL DEFAULT 0,
	[Description] [text] NULL DEFAULT '',
	[Active] [bit] NULL DEFAULT 0,
	[HideList] [bit] NULL DEFAULT 0,
	[ListUnder] [bigint] NULL DEFAULT 0,
	[LoginKeys] [varchar] (2000) NULL DEFAULT '',
	[ManageKeys] [varchar] (2000) NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [PortalScripts] (
	[PortalID] [bigint] NULL DEFAULT 0,
	[ScriptText] [text] NULL DEFAULT '',
	[ScriptType] [varchar] (100) NULL DEFAULT '',
	[ScriptName] [varchar] (255) NULL DEFAULT '',
	[ListUnder] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Postcards] (
	[CardID] [bigint] NULL DEFAULT 0,
	[SentCount] [int] NULL DEFAULT 0,
	[CatID] [bigint] NULL DEFAULT 0,
	[DateAdded] [datetime] NULL,
	[PortalID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [PostcardsCat] (
	[CategoryName] [varchar] (255) NULL DEFAULT '',
	[CatID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [PricingOptions] (
	[Featured] [bit] NULL DEFAULT 0,
	[ModuleID] [bigint] NULL DEFAULT 0,
	[UniqueID] [bigint] NULL DEFAULT 0,
	[BoldTitle] [bit] NULL DEFAULT 0,
	[Highlight] [bit] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Profiles] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[Views] [int] NULL DEFAULT 0,
	[Approved] [bit] NULL DEFAULT 0,
	[ProfileID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[AboutMe] [text] NULL DEFAULT '',
	[AboutMyMatch] [text] NULL DEFAULT '',
	[EnableMatch] [int] NULL DEFAULT 0,
	[EnableComment] [int] NULL DEFAULT 0,
	[HotOrNot] [int] NULL DEFAULT 0,
	[Counter] [int] NULL DEFAULT 0,
	[ProfileType] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Ratings] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[ModuleID] [bigint] NULL DEFAULT 0,
	[UniqueID] [varchar] (50) NULL DEFAULT '',
	[RateUserID] [varchar] (50) NULL DEFAULT '',
	[Rating] [int] NULL DEFAULT 0,
	[IPAddress] [varchar] (255) NULL DEFAULT '',
	[DatePosted] [datetime] NULL
)
[[GO]]
CREATE TABLE [ReferralAddresses] (
	[ToEmailAddress] [varchar] (255) NULL DEFAULT '',
	[Visited] [bit] NULL DEFAULT 0,
	[FromEmailAddress] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ReferralStats] (
	[Visitors] [int] NULL DEFAULT 0,
	[FromEmailAddress] [varchar] (255) NULL DEFAULT '',
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY
)
[[GO]]
CREATE TABLE [Reviews] (
	[ReviewID] [bigint] NULL DEFAULT 0,
	[Question] [varchar] (255) NULL DEFAULT '',
	[ModuleIDs] [varchar] (2000) NULL DEFAULT '',
	[Weight] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [ReviewsUsers] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[ReviewID] [bigint] NULL DEFAULT 0,
	[TotalStars] [int] NULL DEFAULT 0,
	[TotalUsers] [int] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [RStateAgents] (
	[AgentID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[BrokerID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[Username] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [RStateBrokers] (
	[BrokerID] [bigint] NULL DEFAULT 0,
	[BrokerName] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[Approval] [varchar] (255) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[ShowCommission] [bit] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Username] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [RStateProperty] (
	[PostalCode] [varchar] (255) NULL DEFAULT '',
	[ForSale] [bit] NULL DEFAULT 0,
	[NumBathrooms] [int] NULL DEFAULT 0,
	[NumBedrooms] [int] NULL DEFAULT 0,
	[PropertyID] [bigint] NULL DEFAULT 0,
	[City] [varchar] (255) NULL DEFAULT '',
	[State] [varchar] (255) NULL DEFAULT '',
	[County] [varchar] (255) NULL DEFAULT '',
	[PropertyType] [varchar] (255) NULL DEFAULT '',
	[Title] [varchar] (255) NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Visits] [int] NULL DEFAULT 0,
	[Description] [text] NULL DEFAULT '',
	[Price] [money] NULL DEFAULT 0,
	[CatID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[StreetAddress] [varchar] (255) NULL DEFAULT '',
	[AgentID] [bigint] NULL DEFAULT 0,
	[MLSNumber] [varchar] (255) NULL DEFAULT '',
	[Status] [varchar] (255) NULL DEFAULT '',
	[Country] [varchar] (255) NULL DEFAULT '',
	[YearBuilt] [varchar] (255) NULL DEFAULT '',
	[NumRooms] [int] NULL DEFAULT 0,
	[SQFeet] [varchar] (255) NULL DEFAULT '',
	[Type] [varchar] (255) NULL DEFAULT '',
	[Style] [varchar] (255) NULL DEFAULT '',
	[SizeMBedroom] [varchar] (255) NULL DEFAULT '',
	[SizeLivingRoom] [varchar] (255) NULL DEFAULT '',
	[SizeDiningRoom] [varchar] (255) NULL DEFAULT '',
	[SizeKitchen] [varchar] (255) NULL DEFAULT '',
	[SizeLot] [varchar] (255) NULL DEFAULT '',
	[Garage] [varchar] (255) NULL DEFAULT '',
	[Heating] [varchar] (255) NULL DEFAULT '',
	[FeatureInterior] [text] NULL DEFAULT '',
	[FeatureExterior] [text] NULL DEFAULT '',
	[ListingID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL
)
[[GO]]
CREATE TABLE [RStatePropertyPics] (
	[DefaultPicture] [bit] NULL DEFAULT 0,
	[PropertyID] [bigint] NULL DEFAULT 0,
	[PictureID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Scripts] (
	[ScriptText] [text] NULL DEFAULT '',
	[ScriptType] [varchar] (100) NULL DEFAULT '',
	[UserID] [varchar] (50) NULL DEFAULT '',
	[ModuleIDs] [varchar] (2000) NULL DEFAULT '',
	[PortalIDs] [varchar] (2000) NULL DEFAULT '',
	[CatIDs] [varchar] (2000) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[Description] [varchar] (255) NULL DEFAULT '',
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY
)
[[GO]]
CREATE TABLE [SEOTitles] (
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[PageTitle] [varchar] (255) NULL DEFAULT '',
	[PageURL] [varchar] (255) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [SerialNumbers] (
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[SerialNumber] [varchar] (255) NULL DEFAULT '',
	[ActivationCode] [varchar] (100) NULL DEFAULT '',
	[ClientName] [varchar] (255) NULL DEFAULT '',
	[SerialType] [varchar] (255) NULL DEFAULT '',
	[Activated] [bit] NULL DEFAULT 0,
	[DatePurchased] [datetime] NULL,
	[DomainName] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [SetupOptions] (
	[ModuleID] [bigint] NULL DEFAULT 0,
	[ValueText] [varchar] (255) NULL DEFAULT '',
	[ValueType] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ShopProducts] (
	[UnitPrice] [money] NULL DEFAULT 0,
	[ProductID] [bigint] NULL DEFAULT 0,
	[RecurringPrice] [money] NULL DEFAULT 0,
	[ProductName] [varchar] (255) NULL DEFAULT '',
	[ModuleID] [bigint] NULL DEFAULT 0,
	[RecurringCycle] [varchar] (255) NULL DEFAULT '',
	[ModelNumber] [varchar] (100) NULL DEFAULT '',
	[SalePrice] [money] NULL DEFAULT 0,
	[Handling] [money] NULL DEFAULT 0,
	[Description] [text] NULL DEFAULT '',
	[CatID] [bigint] NULL DEFAULT 0,
	[AffiliateRecurringPrice] [money] NULL DEFAULT 0,
	[AffiliateUnitPrice] [money] NULL DEFAULT 0,
	[ShortDesc] [text] NULL DEFAULT '',
	[Active] [bit] NULL DEFAULT 0,
	[ExcludeAffiliate] [bit] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[Inventory] [int] NULL DEFAULT 0,
	[AssocID] [bigint] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[UseInventory] [bit] NULL DEFAULT 0,
	[ItemWeight] [float] NULL DEFAULT 0,
	[DimH] [float] NULL DEFAULT 0,
	[DimL] [float] NULL DEFAULT 0,
	[DimW] [float] NULL DEFAULT 0,
	[NewsletID] [bigint] NULL DEFAULT 0,
	[TaxExempt] [bit] NULL DEFAULT 0,
	[WeightType] [varchar] (255) NULL DEFAULT '',
	[Manufacture] [varchar] (255) NULL DEFAULT '',
	[SKU] [varchar] (255) NULL DEFAULT '',
	[ShipOption] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Speakers] (
	[PortalID] [bigint] NULL DEFAULT 0,
	[LastName] [varchar] (255) NULL DEFAULT '',
	[SpeakerID] [bigint] NULL DEFAULT 0,
	[FirstName] [varchar] (255) NULL DEFAULT '',
	[Bio] [text] NULL DEFAULT '',
	[Cred] [varchar] (255) NULL DEFAULT '',
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[Title] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [SpeakSpeeches] (
	[PortalID] [bigint] NULL DEFAULT 0,
	[Subject] [varchar] (255) NULL DEFAULT '',
	[SpeakerID] [bigint] NULL DEFAULT 0,
	[SpeechID] [bigint] NULL DEFAULT 0,
	[TopicID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [SpeakTopics] (
	[TopicName] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[TopicID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Sports] (
	[SportName] [varchar] (255) NULL DEFAULT '',
	[SportID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[MenSport] [varchar] (255) NULL DEFAULT '',
	[TeamYear] [varchar] (255) NULL DEFAULT '',
	[SeasonOutlook] [text] NULL DEFAULT '',
	[Recap] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [SportsCoaches] (
	[CoachID] [bigint] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[FullName] [varchar] (255) NULL DEFAULT '',
	[SportID] [bigint] NULL DEFAULT 0,
	[CoachTitle] [varchar] (255) NULL DEFAULT '',
	[Bios] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [SportsGames] (
	[PlayDate] [datetime] NULL,
	[PortalID] [bigint] NULL DEFAULT 0,
	[Opponent] [varchar] (255) NULL DEFAULT '',
	[HomeScore] [int] NULL DEFAULT 0,
	[OpponentScore] [int] NULL DEFAULT 0,
	[Conference] [varchar] (255) NULL DEFAULT '',
	[PlayTime] [datetime] NULL,
	[GameID] [bigint] NULL DEFAULT 0,
	[SportID] [bigint] NULL DEFAULT 0,
	[Location] [varchar] (255) NULL DEFAULT '',
	[Highlights] [text] NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [SportsPlayers] (
	[PlayerNumber] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[AthleteID] [bigint] NULL DEFAULT 0,
	[FullName] [varchar] (255) NULL DEFAULT '',
	[PlayerOfTheWeek] [bit] NULL DEFAULT 0,
	[PlayerYear] [varchar] (255) NULL DEFAULT '',
	[SportID] [bigint] NULL DEFAULT 0,
	[HighSchool] [varchar] (255) NULL DEFAULT '',
	[PlayerHeight] [varchar] (255) NULL DEFAULT '',
	[PlayerPosition] [varchar] (255) NULL DEFAULT '',
	[Bios] [text] NULL DEFAULT '',
	[HomeTown] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Stocks] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[Symbols] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [TargetZones] (
	[ZoneName] [varchar] (255) NULL DEFAULT '',
	[ZoneID] [bigint] NULL DEFAULT 0,
	[ModuleID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [TaxCalculator] (
	[State] [varchar] (255) NULL DEFAULT '',
	[TaxPercent] [float] NULL DEFAULT 0,
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[TaxName] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [UPagesGuestbook] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[DatePosted] [datetime] NULL,
	[EntryID] [bigint] NULL DEFAULT 0,
	[Message] [text] NULL DEFAULT '',
	[EmailAddress] [varchar] (255) NULL DEFAULT '',
	[SiteURL] [varchar] (255) NULL DEFAULT '',
	[ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY
)
[[GO]]
CREATE TABLE [UPagesPages] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[PageID] [bigint] NULL DEFAULT 0,
	[PageName] [varchar] (255) NULL DEFAULT '',
	[PageTitle] [varchar] (255) NULL DEFAULT '',
	[Weight] [int] NULL DEFAULT 0,
	[PageText] [text] NULL DEFAULT '',
	[TemplateID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [UPagesSites] (
	[UserID] [varchar] (50) NULL DEFAULT '',
	[SiteID] [bigint] NULL DEFAULT 0,
	[SiteName] [varchar] (255) NULL DEFAULT '',
	[Description] [text] NULL DEFAULT '',
	[Password] [varchar] (255) NULL DEFAULT '',
	[TemplateID] [bigint] NULL DEFAULT 0,
	[Visits] [int] NULL DEFAULT 0,
	[Guestbook] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[DateCreated] [datetime] NULL
)
[[GO]]
CREATE TABLE [UPagesTemplates] (
	[TemplateID] [bigint] NULL DEFAULT 0,
	[HTMLCode] [text] NULL DEFAULT '',
	[Active] [bit] NULL DEFAULT 0,
	[TemplateName] [varchar] (255) NULL DEFAULT '',
	[AccessKeys] [varchar] (2000) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [Uploads] (
	[FileName] [varchar] (255) NULL DEFAULT '',
	[UploadID] [bigint] NULL DEFAULT 0,
	[ModuleID] [bigint] NULL DEFAULT 0,
	[UniqueID] [bigint] NULL DEFAULT 0,
	[TotalRates] [int] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[UserRates] [int] NULL DEFAULT 0,
	[Approved] [bit] NULL DEFAULT 0,
	[pType] [int] NULL DEFAULT 0,
	[isTemp] [bit] NULL DEFAULT 0,
	[FileContents] [text] NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[ContentType] [varchar] (255) NULL DEFAULT '',
	[FileSize] [int] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL,
	[pDir] [varchar] (255) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [UserReviewAnswers] (
	[ReviewID] [bigint] NULL DEFAULT 0,
	[QuestionID] [bigint] NULL DEFAULT 0,
	[Rating] [int] NULL DEFAULT 0,
	[AnswerID] [bigint] NULL DEFAULT 0,
	[Answer] [text] NULL DEFAULT '',
	[CatID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [UserReviewCustomOptions] (
	[QuestionID] [bigint] NULL DEFAULT 0,
	[OptionID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
	[OptionName] [varchar] (255) NULL DEFAULT '',
	[CatID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [UserReviewQuestions] (
	[QuestionID] [bigint] NULL DEFAULT 0,
	[CatID] [bigint] NULL DEFAULT 0,
	[Questions] [text] NULL DEFAULT '',
	[Rating] [int] NULL DEFAULT 0,
	[SharedQuestion] [bit] NULL DEFAULT 0,
	[PortalID] [bigint] NULL DEFAULT 0,
	[Required] [bit] NULL DEFAULT 0,
	[Custom] [bit] NULL DEFAULT 0,
	[QuestionNumber] [int] NULL DEFAULT 0,
	[TextareaBox] [bit] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [UserReviewTitles] (
	[CatID] [bigint] NULL DEFAULT 0
)
[[GO]]
CREATE TABLE [Vouchers] (
	[VoucherID] [bigint] NULL DEFAULT 0,
	[BuyTitle] [varchar] (255) NULL DEFAULT '',
	[BuyEndDate] [datetime] NULL,
	[UserID] [varchar] (50) NULL DEFAULT '',
	[SalePrice] [money] NULL DEFAULT 0,
	[RegularPrice] [money] NULL DEFAULT 0,
	[PurchaseCode] [varchar] (255) NULL DEFAULT '',
	[Address] [varchar] (255) NULL DEFAULT '',
	[ApproveEmailID] [bigint] NULL DEFAULT 0,
	[BusinessName] [varchar] (255) NULL DEFAULT '',
	[City] [varchar] (255) NULL DEFAULT '',
	[MaxNumPerUser] [int] NULL DEFAULT 0,
	[Quantity] [int] NULL DEFAULT 0,
	[RedemptionEnd] [datetime] NULL,
	[ShortDescription] [varchar] (255) NULL DEFAULT '',
	[State] [varchar] (255) NULL DEFAULT '',
	[Status] [varchar] (255) NULL DEFAULT '',
	[ZipCode] [varchar] (255) NULL DEFAULT '',
	[CatID] [bigint] NULL DEFAULT 0,
	[FinePrint] [text] NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[TwitterHTML] [text] NULL DEFAULT '',
	[BuyEmailID] [bigint] NULL DEFAULT 0,
	[CategoryURL] [varchar] (255) NULL DEFAULT '',
	[Disclaimer] [text] NULL DEFAULT '',
	[LongDescription] [text] NULL DEFAULT '',
	[PhoneNumber] [varchar] (255) NULL DEFAULT '',
	[RedemptionStart] [datetime] NULL,
	[AdminEmailID] [bigint] NULL DEFAULT 0,
	[ContactEmail] [varchar] (255) NULL DEFAULT '',
	[ContactName] [varchar] (255) NULL DEFAULT '',
	[Country] [varchar] (255) NULL DEFAULT '',
	[TotalPurchases] [int] NULL DEFAULT 0,
	[DatePosted] [datetime] NULL
)
[[GO]]
CREATE TABLE [VouchersPurchased] (
	[PurchaseID] [bigint] NULL DEFAULT 0,
	[VoucherID] [bigint] NULL DEFAULT 0,
	[Redeemed] [bit] NULL DEFAULT 0,
	[CartID] [bigint] NULL DEFAULT 0,
	[Counter] [int] NULL DEFAULT 0,
	[PurchaseCode] [varchar] (255) NULL DEFAULT '',
	[PortalID] [bigint] NULL DEFAULT 0,
	[UserID] [varchar] (50) NULL DEFAULT ''
)
[[GO]]
CREATE TABLE [ZipCodes] (
	[ZipCode] [varchar] (20) NULL DEFAULT '',
	[Latitude] [float] NULL DEFAULT 0,
	[Longitude] [float] NULL DEFAULT 0
)
