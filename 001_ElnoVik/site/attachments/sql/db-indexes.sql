-- Indexes on the columns the code looks rows up by (record keys, owner, category, portal, module).
CREATE INDEX [IX_Activities_ActivityID] ON [Activities] ([ActivityID])
[[GO]]
CREATE INDEX [IX_Activities_UserID] ON [Activities] ([UserID])
[[GO]]
CREATE INDEX [IX_Activities_ModuleID] ON [Activities] ([ModuleID])
[[GO]]
CREATE INDEX [IX_Advertisements_AdID] ON [Advertisements] ([AdID])
[[GO]]
CREATE INDEX [IX_Advertisements_UserID] ON [Advertisements] ([UserID])
[[GO]]
CREATE INDEX [IX_AffiliatePaid_AffiliateID] ON [AffiliatePaid] ([AffiliateID])
[[GO]]
CREATE INDEX [IX_Alumni_AlumniID] ON [Alumni] ([AlumniID])
[[GO]]
CREATE INDEX [IX_ApprovalEmails_EmailID] ON [ApprovalEmails] ([EmailID])
[[GO]]
CREATE INDEX [IX_Approvals_ApproveID] ON [Approvals] ([ApproveID])
[[GO]]
CREATE INDEX [IX_ApprovalXML_XMLID] ON [ApprovalXML] ([XMLID])
[[GO]]
CREATE INDEX [IX_ApprovalXML_UniqueID] ON [ApprovalXML] ([UniqueID])
[[GO]]
CREATE INDEX [IX_ApprovalXML_ModuleID] ON [ApprovalXML] ([ModuleID])
[[GO]]
CREATE INDEX [IX_Articles_ArticleID] ON [Articles] ([ArticleID])
[[GO]]
CREATE INDEX [IX_Articles_CatID] ON [Articles] ([CatID])
[[GO]]
CREATE INDEX [IX_Articles_PortalID] ON [Articles] ([PortalID])
[[GO]]
CREATE INDEX [IX_Associations_AssociationID] ON [Associations] ([AssociationID])
[[GO]]
CREATE INDEX [IX_Associations_ModuleID] ON [Associations] ([ModuleID])
[[GO]]
CREATE INDEX [IX_Associations_PortalID] ON [Associations] ([PortalID])
[[GO]]
CREATE INDEX [IX_Associations_UniqueID] ON [Associations] ([UniqueID])
[[GO]]
CREATE INDEX [IX_AuctionAds_AdID] ON [AuctionAds] ([AdID])
[[GO]]
CREATE INDEX [IX_AuctionAds_CatID] ON [AuctionAds] ([CatID])
[[GO]]
CREATE INDEX [IX_AuctionAds_UserID] ON [AuctionAds] ([UserID])
[[GO]]
CREATE INDEX [IX_AuctionAds_PortalID] ON [AuctionAds] ([PortalID])
[[GO]]
CREATE INDEX [IX_AuctionFeedback_ToUserID] ON [AuctionFeedback] ([ToUserID])
[[GO]]
CREATE INDEX [IX_Blog_BlogID] ON [Blog] ([BlogID])
[[GO]]
CREATE INDEX [IX_Blog_PortalID] ON [Blog] ([PortalID])
[[GO]]
CREATE INDEX [IX_Blog_UserID] ON [Blog] ([UserID])
[[GO]]
CREATE INDEX [IX_BusinessListings_BusinessID] ON [BusinessListings] ([BusinessID])
[[GO]]
CREATE INDEX [IX_BusinessListings_UserID] ON [BusinessListings] ([UserID])
[[GO]]
CREATE INDEX [IX_BusinessListings_CatID] ON [BusinessListings] ([CatID])
[[GO]]
CREATE INDEX [IX_BusinessListings_PortalID] ON [BusinessListings] ([PortalID])
[[GO]]
CREATE INDEX [IX_Categories_ListUnder] ON [Categories] ([ListUnder])
[[GO]]
CREATE INDEX [IX_Categories_CatID] ON [Categories] ([CatID])
[[GO]]
CREATE INDEX [IX_CategoriesModules_CatID] ON [CategoriesModules] ([CatID])
[[GO]]
CREATE INDEX [IX_CategoriesModules_ModuleID] ON [CategoriesModules] ([ModuleID])
[[GO]]
CREATE INDEX [IX_CategoriesPages_CatID] ON [CategoriesPages] ([CatID])
[[GO]]
CREATE INDEX [IX_CategoriesPortals_CatID] ON [CategoriesPortals] ([CatID])
[[GO]]
CREATE INDEX [IX_CategoriesPortals_PortalID] ON [CategoriesPortals] ([PortalID])
[[GO]]
CREATE INDEX [IX_CAuction_AuctionID] ON [CAuction] ([AuctionID])
[[GO]]
CREATE INDEX [IX_CAuction_CatID] ON [CAuction] ([CatID])
[[GO]]
CREATE INDEX [IX_ChatMessages_FromUserID] ON [ChatMessages] ([FromUserID])
[[GO]]
CREATE INDEX [IX_ChatRooms_RoomID] ON [ChatRooms] ([RoomID])
[[GO]]
CREATE INDEX [IX_ClassifiedsAds_AdID] ON [ClassifiedsAds] ([AdID])
[[GO]]
CREATE INDEX [IX_ClassifiedsAds_UserID] ON [ClassifiedsAds] ([UserID])
[[GO]]
CREATE INDEX [IX_ClassifiedsAds_CatID] ON [ClassifiedsAds] ([CatID])
[[GO]]
CREATE INDEX [IX_ClassifiedsAds_PortalID] ON [ClassifiedsAds] ([PortalID])
[[GO]]
CREATE INDEX [IX_ClassifiedsFeedback_ToUserID] ON [ClassifiedsFeedback] ([ToUserID])
[[GO]]
CREATE INDEX [IX_Comments_UniqueID] ON [Comments] ([UniqueID])
[[GO]]
CREATE INDEX [IX_Comments_ModuleID] ON [Comments] ([ModuleID])
[[GO]]
CREATE INDEX [IX_Comments_UserID] ON [Comments] ([UserID])
[[GO]]
CREATE INDEX [IX_ContentRotator_ContentID] ON [ContentRotator] ([ContentID])
[[GO]]
CREATE INDEX [IX_CustomFieldOptions_OptionID] ON [CustomFieldOptions] ([OptionID])
[[GO]]
CREATE INDEX [IX_CustomFields_FieldID] ON [CustomFields] ([FieldID])
[[GO]]
CREATE INDEX [IX_CustomFieldUsers_FieldID] ON [CustomFieldUsers] ([FieldID])
[[GO]]
CREATE INDEX [IX_CustomFieldUsers_UserID] ON [CustomFieldUsers] ([UserID])
[[GO]]
CREATE INDEX [IX_CustomFieldUsers_ModuleID] ON [CustomFieldUsers] ([ModuleID])
[[GO]]
CREATE INDEX [IX_CustomFieldUsers_UniqueID] ON [CustomFieldUsers] ([UniqueID])
[[GO]]
CREATE INDEX [IX_CustomFieldUsers_PortalID] ON [CustomFieldUsers] ([PortalID])
[[GO]]
CREATE INDEX [IX_CustomSections_SectionID] ON [CustomSections] ([SectionID])
[[GO]]
CREATE INDEX [IX_DiscountSystem_DiscountID] ON [DiscountSystem] ([DiscountID])
[[GO]]
CREATE INDEX [IX_DiscountSystem_PortalID] ON [DiscountSystem] ([PortalID])
[[GO]]
CREATE INDEX [IX_ELearnCourses_CourseID] ON [ELearnCourses] ([CourseID])
[[GO]]
CREATE INDEX [IX_ELearnCourses_CatID] ON [ELearnCourses] ([CatID])
[[GO]]
CREATE INDEX [IX_ELearnExamGrades_ExamID] ON [ELearnExamGrades] ([ExamID])
[[GO]]
CREATE INDEX [IX_ELearnExamGrades_UserID] ON [ELearnExamGrades] ([UserID])
[[GO]]
CREATE INDEX [IX_ELearnExamQuestions_QuestionID] ON [ELearnExamQuestions] ([QuestionID])
[[GO]]
CREATE INDEX [IX_ELearnExams_ExamID] ON [ELearnExams] ([ExamID])
[[GO]]
CREATE INDEX [IX_ELearnExamUsers_ExamID] ON [ELearnExamUsers] ([ExamID])
[[GO]]
CREATE INDEX [IX_ELearnExamUsers_UserID] ON [ELearnExamUsers] ([UserID])
[[GO]]
CREATE INDEX [IX_ELearnHomeUsers_HomeID] ON [ELearnHomeUsers] ([HomeID])
[[GO]]
CREATE INDEX [IX_ELearnHomeUsers_UserID] ON [ELearnHomeUsers] ([UserID])
[[GO]]
CREATE INDEX [IX_ELearnHomework_HomeID] ON [ELearnHomework] ([HomeID])
[[GO]]
CREATE INDEX [IX_ELearnStudents_StudentID] ON [ELearnStudents] ([StudentID])
[[GO]]
CREATE INDEX [IX_ELearnStudents_UserID] ON [ELearnStudents] ([UserID])
[[GO]]
CREATE INDEX [IX_EmailTemplates_TemplateID] ON [EmailTemplates] ([TemplateID])
[[GO]]
CREATE INDEX [IX_EventCalendar_EventID] ON [EventCalendar] ([EventID])
[[GO]]
CREATE INDEX [IX_EventCalendar_PortalID] ON [EventCalendar] ([PortalID])
[[GO]]
CREATE INDEX [IX_EventCalendar_UserID] ON [EventCalendar] ([UserID])
[[GO]]
CREATE INDEX [IX_EventTypes_TypeID] ON [EventTypes] ([TypeID])
[[GO]]
CREATE INDEX [IX_EventTypes_PortalID] ON [EventTypes] ([PortalID])
[[GO]]
CREATE INDEX [IX_FAQ_FAQID] ON [FAQ] ([FAQID])
[[GO]]
CREATE INDEX [IX_Favorites_UserID] ON [Favorites] ([UserID])
[[GO]]
CREATE INDEX [IX_FormAnswers_FormID] ON [FormAnswers] ([FormID])
[[GO]]
CREATE INDEX [IX_FormAnswers_UserID] ON [FormAnswers] ([UserID])
[[GO]]
CREATE INDEX [IX_FormOptions_QuestionID] ON [FormOptions] ([QuestionID])
[[GO]]
CREATE INDEX [IX_FormQuestions_QuestionID] ON [FormQuestions] ([QuestionID])
[[GO]]
CREATE INDEX [IX_Forms_FormID] ON [Forms] ([FormID])
[[GO]]
CREATE INDEX [IX_Forms_PortalID] ON [Forms] ([PortalID])
[[GO]]
CREATE INDEX [IX_FormSections_SectionID] ON [FormSections] ([SectionID])
[[GO]]
CREATE INDEX [IX_ForumsMessages_TopicID] ON [ForumsMessages] ([TopicID])
[[GO]]
CREATE INDEX [IX_ForumsMessages_UserID] ON [ForumsMessages] ([UserID])
[[GO]]
CREATE INDEX [IX_ForumsMessages_CatID] ON [ForumsMessages] ([CatID])
[[GO]]
CREATE INDEX [IX_ForumsMessages_PortalID] ON [ForumsMessages] ([PortalID])
[[GO]]
CREATE INDEX [IX_FriendsList_AddedUserID] ON [FriendsList] ([AddedUserID])
[[GO]]
CREATE INDEX [IX_FriendsList_UserID] ON [FriendsList] ([UserID])
[[GO]]
CREATE INDEX [IX_GalleryPhotos_PhotoID] ON [GalleryPhotos] ([PhotoID])
[[GO]]
CREATE INDEX [IX_GalleryPhotos_CatID] ON [GalleryPhotos] ([CatID])
[[GO]]
CREATE INDEX [IX_GalleryPhotos_PortalID] ON [GalleryPhotos] ([PortalID])
[[GO]]
CREATE INDEX [IX_Games_GameID] ON [Games] ([GameID])
[[GO]]
CREATE INDEX [IX_GroupLists_ListID] ON [GroupLists] ([ListID])
[[GO]]
CREATE INDEX [IX_GroupListsUsers_ListID] ON [GroupListsUsers] ([ListID])
[[GO]]
CREATE INDEX [IX_GroupListsUsers_UserID] ON [GroupListsUsers] ([UserID])
[[GO]]
CREATE INDEX [IX_Guestbook_EntryID] ON [Guestbook] ([EntryID])
[[GO]]
CREATE INDEX [IX_Guestbook_UserID] ON [Guestbook] ([UserID])
[[GO]]
CREATE INDEX [IX_Invoices_InvoiceID] ON [Invoices] ([InvoiceID])
[[GO]]
CREATE INDEX [IX_Invoices_UserID] ON [Invoices] ([UserID])
[[GO]]
CREATE INDEX [IX_Invoices_PortalID] ON [Invoices] ([PortalID])
[[GO]]
CREATE INDEX [IX_Invoices_Products_InvoiceProductID] ON [Invoices_Products] ([InvoiceProductID])
[[GO]]
CREATE INDEX [IX_Invoices_Products_ModuleID] ON [Invoices_Products] ([ModuleID])
[[GO]]
CREATE INDEX [IX_Invoices_Products_PortalID] ON [Invoices_Products] ([PortalID])
[[GO]]
CREATE INDEX [IX_ISAPI_PortalID] ON [ISAPI] ([PortalID])
[[GO]]
CREATE INDEX [IX_ISAPI_ISAPIURL] ON [ISAPI] ([ISAPIURL])
[[GO]]
CREATE INDEX [IX_JobListCompanies_CompanyID] ON [JobListCompanies] ([CompanyID])
[[GO]]
CREATE INDEX [IX_JobListCompanies_PortalID] ON [JobListCompanies] ([PortalID])
[[GO]]
CREATE INDEX [IX_JobListings_JobID] ON [JobListings] ([JobID])
[[GO]]
CREATE INDEX [IX_JobListings_PortalID] ON [JobListings] ([PortalID])
[[GO]]
CREATE INDEX [IX_JobListResumes_ResumeID] ON [JobListResumes] ([ResumeID])
[[GO]]
CREATE INDEX [IX_JobListResumes_PortalID] ON [JobListResumes] ([PortalID])
[[GO]]
CREATE INDEX [IX_JobListResumes_UserID] ON [JobListResumes] ([UserID])
[[GO]]
CREATE INDEX [IX_JobListTitles_TitleID] ON [JobListTitles] ([TitleID])
[[GO]]
CREATE INDEX [IX_JobListTitles_PortalID] ON [JobListTitles] ([PortalID])
[[GO]]
CREATE INDEX [IX_LibrariesFiles_FileID] ON [LibrariesFiles] ([FileID])
[[GO]]
CREATE INDEX [IX_LibrariesFiles_CatID] ON [LibrariesFiles] ([CatID])
[[GO]]
CREATE INDEX [IX_LibrariesFiles_PortalID] ON [LibrariesFiles] ([PortalID])
[[GO]]
CREATE INDEX [IX_LibrariesFiles_UserID] ON [LibrariesFiles] ([UserID])
[[GO]]
CREATE INDEX [IX_LibraryRatings_FileID] ON [LibraryRatings] ([FileID])
[[GO]]
CREATE INDEX [IX_LinksWebsites_LinkID] ON [LinksWebsites] ([LinkID])
[[GO]]
CREATE INDEX [IX_LinksWebsites_PortalID] ON [LinksWebsites] ([PortalID])
[[GO]]
CREATE INDEX [IX_LiveChat_ChatID] ON [LiveChat] ([ChatID])
[[GO]]
CREATE INDEX [IX_LiveChatLogs_ChatID] ON [LiveChatLogs] ([ChatID])
[[GO]]
CREATE INDEX [IX_LiveChatLogs_UserID] ON [LiveChatLogs] ([UserID])
[[GO]]
CREATE INDEX [IX_LiveChatUsers_UserID] ON [LiveChatUsers] ([UserID])
[[GO]]
CREATE INDEX [IX_MatchMaker_ProfileID] ON [MatchMaker] ([ProfileID])
[[GO]]
CREATE INDEX [IX_MatchMaker_PortalID] ON [MatchMaker] ([PortalID])
[[GO]]
CREATE INDEX [IX_MatchMaker_UserID] ON [MatchMaker] ([UserID])
[[GO]]
CREATE INDEX [IX_Members_AffiliateID] ON [Members] ([AffiliateID])
[[GO]]
CREATE INDEX [IX_Members_UserID] ON [Members] ([UserID])
[[GO]]
CREATE INDEX [IX_Members_PortalID] ON [Members] ([PortalID])
[[GO]]
CREATE INDEX [IX_Members_Username] ON [Members] ([Username])
[[GO]]
CREATE INDEX [IX_Members_EmailAddress] ON [Members] ([EmailAddress])
[[GO]]
CREATE INDEX [IX_Messenger_ToUserID] ON [Messenger] ([ToUserID])
[[GO]]
CREATE INDEX [IX_MessengerBlocked_FromUserID] ON [MessengerBlocked] ([FromUserID])
[[GO]]
CREATE INDEX [IX_MessengerBlocked_UserID] ON [MessengerBlocked] ([UserID])
[[GO]]
CREATE INDEX [IX_MessengerSent_FromUserID] ON [MessengerSent] ([FromUserID])
[[GO]]
CREATE INDEX [IX_ModulesNPages_MenuID] ON [ModulesNPages] ([MenuID])
[[GO]]
CREATE INDEX [IX_ModulesNPages_ModuleID] ON [ModulesNPages] ([ModuleID])
[[GO]]
CREATE INDEX [IX_News_NewsID] ON [News] ([NewsID])
[[GO]]
CREATE INDEX [IX_News_PortalID] ON [News] ([PortalID])
[[GO]]
CREATE INDEX [IX_Newsletters_LetterID] ON [Newsletters] ([LetterID])
[[GO]]
CREATE INDEX [IX_NewslettersSent_SentID] ON [NewslettersSent] ([SentID])
[[GO]]
CREATE INDEX [IX_NewslettersUsers_LetterID] ON [NewslettersUsers] ([LetterID])
[[GO]]
CREATE INDEX [IX_NewslettersUsers_UserID] ON [NewslettersUsers] ([UserID])
[[GO]]
CREATE INDEX [IX_OnlineUsers_RoomID] ON [OnlineUsers] ([RoomID])
[[GO]]
CREATE INDEX [IX_OnlineUsers_UserID] ON [OnlineUsers] ([UserID])
[[GO]]
CREATE INDEX [IX_PageStats_PortalID] ON [PageStats] ([PortalID])
[[GO]]
CREATE INDEX [IX_PhotoAlbums_AlbumID] ON [PhotoAlbums] ([AlbumID])
[[GO]]
CREATE INDEX [IX_PhotoAlbums_UserID] ON [PhotoAlbums] ([UserID])
[[GO]]
CREATE INDEX [IX_PhotoAlbums_PortalID] ON [PhotoAlbums] ([PortalID])
[[GO]]
CREATE INDEX [IX_PNQOptions_PollID] ON [PNQOptions] ([PollID])
[[GO]]
CREATE INDEX [IX_PNQQuestions_PollID] ON [PNQQuestions] ([PollID])
[[GO]]
CREATE INDEX [IX_PortalPages_PortalID] ON [PortalPages] ([PortalID])
[[GO]]
CREATE INDEX [IX_Portals_CatID] ON [Portals] ([CatID])
[[GO]]
CREATE INDEX [IX_Portals_DomainName] ON [Portals] ([DomainName])
[[GO]]
CREATE INDEX [IX_PortalScripts_ListUnder] ON [PortalScripts] ([ListUnder])
[[GO]]
CREATE INDEX [IX_PortalScripts_PortalID] ON [PortalScripts] ([PortalID])
[[GO]]
CREATE INDEX [IX_Postcards_CardID] ON [Postcards] ([CardID])
[[GO]]
CREATE INDEX [IX_Postcards_CatID] ON [Postcards] ([CatID])
[[GO]]
CREATE INDEX [IX_Postcards_PortalID] ON [Postcards] ([PortalID])
[[GO]]
CREATE INDEX [IX_PostcardsCat_CatID] ON [PostcardsCat] ([CatID])
[[GO]]
CREATE INDEX [IX_PostcardsCat_PortalID] ON [PostcardsCat] ([PortalID])
[[GO]]
CREATE INDEX [IX_PostcardsCat_CategoryName] ON [PostcardsCat] ([CategoryName])
[[GO]]
CREATE INDEX [IX_Profiles_ProfileID] ON [Profiles] ([ProfileID])
[[GO]]
CREATE INDEX [IX_Profiles_UserID] ON [Profiles] ([UserID])
[[GO]]
CREATE INDEX [IX_Profiles_PortalID] ON [Profiles] ([PortalID])
[[GO]]
CREATE INDEX [IX_Reviews_ReviewID] ON [Reviews] ([ReviewID])
[[GO]]
CREATE INDEX [IX_ReviewsUsers_ReviewID] ON [ReviewsUsers] ([ReviewID])
[[GO]]
CREATE INDEX [IX_ReviewsUsers_UserID] ON [ReviewsUsers] ([UserID])
[[GO]]
CREATE INDEX [IX_RStateAgents_AgentID] ON [RStateAgents] ([AgentID])
[[GO]]
CREATE INDEX [IX_RStateBrokers_BrokerID] ON [RStateBrokers] ([BrokerID])
[[GO]]
CREATE INDEX [IX_RStateProperty_PropertyID] ON [RStateProperty] ([PropertyID])
[[GO]]
CREATE INDEX [IX_RStatePropertyPics_PropertyID] ON [RStatePropertyPics] ([PropertyID])
[[GO]]
CREATE INDEX [IX_Scripts_UserID] ON [Scripts] ([UserID])
[[GO]]
CREATE INDEX [IX_Scripts_ScriptType] ON [Scripts] ([ScriptType])
[[GO]]
CREATE INDEX [IX_ShopProducts_ProductID] ON [ShopProducts] ([ProductID])
[[GO]]
CREATE INDEX [IX_ShopProducts_ModuleID] ON [ShopProducts] ([ModuleID])
[[GO]]
CREATE INDEX [IX_ShopProducts_CatID] ON [ShopProducts] ([CatID])
[[GO]]
CREATE INDEX [IX_ShopProducts_PortalID] ON [ShopProducts] ([PortalID])
[[GO]]
CREATE INDEX [IX_Speakers_SpeakerID] ON [Speakers] ([SpeakerID])
[[GO]]
CREATE INDEX [IX_Speakers_PortalID] ON [Speakers] ([PortalID])
[[GO]]
CREATE INDEX [IX_SpeakSpeeches_SpeakerID] ON [SpeakSpeeches] ([SpeakerID])
[[GO]]
CREATE INDEX [IX_SpeakSpeeches_PortalID] ON [SpeakSpeeches] ([PortalID])
[[GO]]
CREATE INDEX [IX_SpeakTopics_TopicID] ON [SpeakTopics] ([TopicID])
[[GO]]
CREATE INDEX [IX_SpeakTopics_PortalID] ON [SpeakTopics] ([PortalID])
[[GO]]
CREATE INDEX [IX_Sports_SportID] ON [Sports] ([SportID])
[[GO]]
CREATE INDEX [IX_Sports_PortalID] ON [Sports] ([PortalID])
[[GO]]
CREATE INDEX [IX_SportsCoaches_CoachID] ON [SportsCoaches] ([CoachID])
[[GO]]
CREATE INDEX [IX_SportsGames_GameID] ON [SportsGames] ([GameID])
[[GO]]
CREATE INDEX [IX_SportsGames_PortalID] ON [SportsGames] ([PortalID])
[[GO]]
CREATE INDEX [IX_SportsPlayers_AthleteID] ON [SportsPlayers] ([AthleteID])
[[GO]]
CREATE INDEX [IX_SportsPlayers_PortalID] ON [SportsPlayers] ([PortalID])
[[GO]]
CREATE INDEX [IX_Stocks_UserID] ON [Stocks] ([UserID])
[[GO]]
CREATE INDEX [IX_TargetZones_ZoneID] ON [TargetZones] ([ZoneID])
[[GO]]
CREATE INDEX [IX_TargetZones_ModuleID] ON [TargetZones] ([ModuleID])
[[GO]]
CREATE INDEX [IX_UPagesGuestbook_EntryID] ON [UPagesGuestbook] ([EntryID])
[[GO]]
CREATE INDEX [IX_UPagesGuestbook_UserID] ON [UPagesGuestbook] ([UserID])
[[GO]]
CREATE INDEX [IX_UPagesPages_PageID] ON [UPagesPages] ([PageID])
[[GO]]
CREATE INDEX [IX_UPagesPages_UserID] ON [UPagesPages] ([UserID])
[[GO]]
CREATE INDEX [IX_UPagesSites_SiteID] ON [UPagesSites] ([SiteID])
[[GO]]
CREATE INDEX [IX_UPagesSites_UserID] ON [UPagesSites] ([UserID])
[[GO]]
CREATE INDEX [IX_UPagesTemplates_TemplateID] ON [UPagesTemplates] ([TemplateID])
[[GO]]
CREATE INDEX [IX_Uploads_UploadID] ON [Uploads] ([UploadID])
[[GO]]
CREATE INDEX [IX_Uploads_ModuleID] ON [Uploads] ([ModuleID])
[[GO]]
CREATE INDEX [IX_Uploads_UniqueID] ON [Uploads] ([UniqueID])
[[GO]]
CREATE INDEX [IX_Uploads_UserID] ON [Uploads] ([UserID])
[[GO]]
CREATE INDEX [IX_Uploads_PortalID] ON [Uploads] ([PortalID])
[[GO]]
CREATE INDEX [IX_UserReviewAnswers_ReviewID] ON [UserReviewAnswers] ([ReviewID])
[[GO]]
CREATE INDEX [IX_UserReviewAnswers_CatID] ON [UserReviewAnswers] ([CatID])
[[GO]]
CREATE INDEX [IX_UserReviewAnswers_UserID] ON [UserReviewAnswers] ([UserID])
[[GO]]
CREATE INDEX [IX_UserReviewCustomOptions_QuestionID] ON [UserReviewCustomOptions] ([QuestionID])
[[GO]]
CREATE INDEX [IX_UserReviewQuestions_QuestionID] ON [UserReviewQuestions] ([QuestionID])
[[GO]]
CREATE INDEX [IX_UserReviewQuestions_CatID] ON [UserReviewQuestions] ([CatID])
[[GO]]
CREATE INDEX [IX_UserReviewQuestions_PortalID] ON [UserReviewQuestions] ([PortalID])
[[GO]]
CREATE INDEX [IX_Vouchers_VoucherID] ON [Vouchers] ([VoucherID])
[[GO]]
CREATE INDEX [IX_Vouchers_UserID] ON [Vouchers] ([UserID])
[[GO]]
CREATE INDEX [IX_VouchersPurchased_PurchaseID] ON [VouchersPurchased] ([PurchaseID])
