-- Rows the portal needs to run.
-- ModulesNPages: one row per module id the classes use (PageID is the module id for module pages under 200).
-- AdminPageName is left empty where the admin tree links the page itself.
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('1', '1', 'Content Rotator', 'Content Rotator', '', '/cwadmin/admcrotator.aspx', '0', '1', '1', '1', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('2', '2', 'Advertising', 'Advertising', 'advertising.aspx', '/cwadmin/admadvertising.aspx', '1', '1', '1', '2', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('3', '3', 'Search', 'Search', 'search.aspx', '', '1', '1', '1', '3', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('4', '4', 'Contact Us', 'Contact Us', 'contactus.aspx', '', '1', '1', '1', '4', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('5', '5', 'Discounts', 'Discounts', 'discounts.aspx', '/cwadmin/admdiscounts.aspx', '1', '1', '1', '5', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('6', '6', 'Reseller Pricing', 'Reseller Pricing', 'var.aspx', '/cwadmin/admvar.aspx', '1', '1', '0', '6', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('7', '7', 'User Pages', 'User Pages', 'userpages.aspx', '/cwadmin/admuserpages.aspx', '1', '1', '1', '7', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('8', '8', 'Comments and Ratings', 'Comments and Ratings', '', '', '0', '1', '1', '8', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('9', '9', 'FAQ', 'FAQ', 'faq.aspx', '/cwadmin/admfaq.aspx', '1', '1', '1', '9', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('10', '10', 'Library', 'Library', 'library.aspx', '/cwadmin/admlibrary.aspx', '1', '1', '1', '10', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('12', '12', 'Forums', 'Forums', 'forums.aspx', '/cwadmin/admforums.aspx', '1', '1', '1', '11', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('13', '13', 'Forms', 'Forms', 'forms.aspx', '/cwadmin/admforms.aspx', '1', '1', '1', '12', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('14', '14', 'Guestbook', 'Guestbook', 'guestbook.aspx', '/cwadmin/admguestbook.aspx', '1', '1', '1', '13', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('15', '15', 'Stocks', 'Stocks', 'stocks.aspx', '', '1', '1', '1', '14', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('16', '16', 'Home', 'Home', 'default.aspx', '', '1', '1', '1', '15', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('17', '17', 'Messenger', 'Messenger', 'messenger.aspx', '', '1', '1', '1', '16', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('18', '18', 'Match Maker', 'Match Maker', 'matchmaker.aspx', '/cwadmin/admmatchmaker.aspx', '1', '1', '1', '17', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('19', '19', 'Links', 'Links', 'links.aspx', '/cwadmin/admlinks.aspx', '1', '1', '1', '18', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('20', '20', 'Business Directory', 'Business Directory', 'businesses.aspx', '/cwadmin/admbusiness.aspx', '1', '1', '1', '19', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('21', '21', 'Login', 'Login', 'login.aspx', '', '1', '1', '1', '20', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('23', '23', 'News', 'News', 'news.aspx', '/cwadmin/admnews.aspx', '1', '1', '1', '21', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('24', '24', 'Newsletters', 'Newsletters', '', '', '0', '1', '1', '22', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('25', '25', 'Polls', 'Polls', 'polls.aspx', '/cwadmin/admpolls.aspx', '1', '1', '1', '23', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('26', '26', 'Page Counter', 'Page Counter', '', '', '0', '1', '1', '24', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('27', '27', 'Live Support', 'Live Support', 'livesupport.aspx', '/cwadmin/admlivesupport.aspx', '1', '1', '1', '25', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('28', '28', 'Photo Albums', 'Photo Albums', 'photos.aspx', '/cwadmin/admphotos.aspx', '1', '1', '1', '26', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('29', '29', 'Signup', 'Signup', 'signup.aspx', '', '1', '1', '1', '27', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('30', '30', 'Site Map', 'Site Map', 'sitemap.aspx', '', '1', '1', '1', '28', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('31', '31', 'Auctions', 'Auctions', 'auction.aspx', '/cwadmin/admauction.aspx', '1', '1', '1', '29', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('32', '32', 'Real Estate', 'Real Estate', 'realestate.aspx', '/cwadmin/admrealestate.aspx', '1', '1', '1', '30', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('33', '33', 'My Account', 'My Account', 'account.aspx', '', '1', '1', '1', '31', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('34', '34', 'Who Is Online', 'Who Is Online', 'whoson.aspx', '', '1', '1', '1', '32', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('35', '35', 'Articles', 'Articles', 'articles.aspx', '/cwadmin/admarticles.aspx', '1', '1', '1', '33', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('36', '36', 'Reviews', 'Reviews', 'reviews.aspx', '/cwadmin/admreviews.aspx', '1', '1', '1', '34', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('37', '37', 'E-Learning', 'E-Learning', 'elearning.aspx', '/cwadmin/admelearning.aspx', '1', '1', '1', '35', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('38', '38', 'Memberships', 'Memberships', 'memberships.aspx', '', '1', '1', '1', '36', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('39', '39', 'Affiliate', 'Affiliate', '', '', '0', '1', '1', '37', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('40', '40', 'Hot or Not', 'Hot or Not', 'hotornot.aspx', '/cwadmin/admhotornot.aspx', '1', '1', '1', '38', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('41', '41', 'Shopping Mall', 'Shopping Mall', 'shopmall.aspx', '/cwadmin/admshopmall.aspx', '1', '1', '1', '39', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('42', '42', 'Chat Rooms', 'Chat Rooms', 'teleconference.aspx', '/cwadmin/admchatrooms.aspx', '1', '1', '1', '40', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('43', '43', 'Refer Friends', 'Refer Friends', 'referrer.aspx', '', '1', '1', '1', '41', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('44', '44', 'Classifieds', 'Classifieds', 'classifieds.aspx', '/cwadmin/admclassifieds.aspx', '1', '1', '1', '42', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('45', '45', 'Sports', 'Sports', 'sportsman.aspx', '/cwadmin/admsports.aspx', '1', '1', '1', '43', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('46', '46', 'Events', 'Events', 'events.aspx', '/cwadmin/admevents.aspx', '1', '1', '1', '44', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('47', '47', 'Games', 'Games', 'games.aspx', '/cwadmin/admgames.aspx', '1', '1', '1', '45', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('48', '48', 'Jobs', 'Jobs', 'jobs.aspx', '/cwadmin/admjobs.aspx', '1', '1', '1', '46', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('49', '49', 'Alumni', 'Alumni', 'alumni.aspx', '/cwadmin/admalumni.aspx', '1', '1', '1', '47', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('50', '50', 'Speakers', 'Speakers', 'speaker.aspx', '/cwadmin/admspeakers.aspx', '1', '1', '1', '48', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('51', '51', 'Postcards', 'Postcards', 'postcards.aspx', '/cwadmin/admpostcards.aspx', '1', '1', '1', '49', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('52', '52', 'Gallery', 'Gallery', 'gallery.aspx', '/cwadmin/admgallery.aspx', '1', '1', '1', '50', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('53', '53', 'vTiger CRM', 'vTiger CRM', '', '/cwadmin/admvtiger.aspx', '0', '1', '1', '51', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('54', '54', 'Click to Call', 'Click to Call', 'click2call.aspx', '', '1', '1', '1', '52', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('55', '55', 'Weather', 'Weather', 'weather.aspx', '', '1', '1', '1', '53', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('56', '56', 'International News', 'International News', '', '', '0', '1', '1', '54', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('57', '57', 'Horoscopes', 'Horoscopes', 'horoscopes.aspx', '', '1', '1', '1', '55', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('58', '58', 'PCR', 'PCR', 'pcr.aspx', '/cwadmin/admpcr.aspx', '1', '1', '1', '56', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('59', '59', 'SugarCRM', 'SugarCRM', '', '/cwadmin/admsugarcrm.aspx', '0', '1', '1', '57', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('60', '60', 'Portals', 'Portals', 'portals.aspx', '/cwadmin/admportals.aspx', '1', '1', '1', '58', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('61', '61', 'Blogs', 'Blogs', 'blogs.aspx', '/cwadmin/admblogs.aspx', '1', '1', '1', '59', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('62', '62', 'Auctions 2', 'Auctions 2', 'cauction.aspx', '/cwadmin/admcauction.aspx', '1', '1', '1', '60', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('63', '63', 'Profiles', 'Profiles', 'profiles.aspx', '/cwadmin/admprofiles.aspx', '1', '1', '1', '61', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('64', '64', 'Invoices', 'Invoices', '', '', '0', '1', '1', '62', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('65', '65', 'Vouchers', 'Vouchers', 'vouchers.aspx', '/cwadmin/admvouchers.aspx', '1', '1', '1', '63', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('990', '0', 'Group Lists', 'Group Lists', '', '', '0', '1', '1', '64', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('991', '0', 'Administrator', 'Administrator', '', '', '0', '1', '1', '65', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('992', '0', 'Website', 'Website', '', '', '0', '1', '1', '66', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('993', '0', 'Menus', 'Menus', '', '', '0', '1', '1', '67', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('994', '0', 'Signup Options', 'Signup Options', '', '', '0', '1', '1', '68', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('995', '0', 'Shopping Cart', 'Shopping Cart', 'viewcart.aspx', '/cwadmin/admshopcart.aspx', '1', '1', '1', '69', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('997', '0', 'Member Classes', 'Member Classes', '', '', '0', '1', '1', '70', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('998', '0', 'Activities', 'Activities', '', '', '0', '1', '1', '71', '', '', '', '', '', '', '0')
[[GO]]
-- My Account's tabs: the account menu (MenuID 8) as links (PageID 201) to the account page's sections.
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Favorites', 'Favorites', 'account.aspx?Show=Favorites', '', '8', '1', '1', '1', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Wish List', 'Wish List', 'account.aspx?Show=WishList', '', '8', '1', '1', '2', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Friends', 'Friends', 'account.aspx?Show=Friends', '', '8', '1', '1', '3', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Orders', 'Orders', 'account.aspx?Show=Orders', '', '8', '1', '1', '4', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Messenger', 'Messenger', 'account.aspx?Show=Messenger', '', '8', '1', '1', '5', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Blogs', 'Blogs', 'account.aspx?Show=Blogs', '', '8', '1', '1', '6', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Forums', 'Forums', 'account.aspx?Show=Forums', '', '8', '1', '1', '7', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Affiliate', 'Affiliate', 'account.aspx?Show=Affiliate', '', '8', '1', '1', '8', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Memberships', 'Memberships', 'account.aspx?Show=Memberships', '', '8', '1', '1', '9', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Ad Stats', 'Ad Stats', 'account.aspx?Show=AdStats', '', '8', '1', '1', '10', '', '', '', '', '', '', '0')
[[GO]]
INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, AdminPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, Description, Keywords, PageText, TargetWindow, Visits) VALUES('0', '201', 'Profile', 'Profile', 'account.aspx?Show=Profile', '', '8', '1', '1', '11', '', '', '', '', '', '', '0')
[[GO]]
-- Access keys 1-4 and classes 1-4 take their ids in this order. Key 2 is the administrator key;
-- the installer's admin is class 2 with keys |1|,|2|,|3|,|4|; new members start in class 4 (StartupClass).
INSERT INTO AccessKeys (KeyName) VALUES('Guests')
[[GO]]
INSERT INTO AccessKeys (KeyName) VALUES('Administrators')
[[GO]]
INSERT INTO AccessKeys (KeyName) VALUES('Moderators')
[[GO]]
INSERT INTO AccessKeys (KeyName) VALUES('Members')
[[GO]]
INSERT INTO AccessClasses (ClassName, KeyIDs, LoggedDays, LoggedSwitchTo, InDays, InSwitchTo, PrivateClass, PortalIDs, Description, SortGroup) VALUES('Guests', '|1|', '0', '0', '0', '0', '0', '|0|', 'Visitors and members without a membership', '1')
[[GO]]
INSERT INTO AccessClasses (ClassName, KeyIDs, LoggedDays, LoggedSwitchTo, InDays, InSwitchTo, PrivateClass, PortalIDs, Description, SortGroup) VALUES('Administrators', '|1|,|2|,|3|,|4|', '0', '0', '0', '0', '0', '|0|', 'Site administrators', '1')
[[GO]]
INSERT INTO AccessClasses (ClassName, KeyIDs, LoggedDays, LoggedSwitchTo, InDays, InSwitchTo, PrivateClass, PortalIDs, Description, SortGroup) VALUES('Moderators', '|1|,|3|,|4|', '0', '0', '0', '0', '0', '|0|', 'Members who moderate content', '1')
[[GO]]
INSERT INTO AccessClasses (ClassName, KeyIDs, LoggedDays, LoggedSwitchTo, InDays, InSwitchTo, PrivateClass, PortalIDs, Description, SortGroup) VALUES('Members', '|1|,|4|', '0', '0', '0', '0', '0', '|0|', 'Registered members', '1')
[[GO]]
-- Games: the ids clsGames.USR_Games_Play knows, each playing /games/<ImageFile name>.swf; the list's pictures are /images/games/<ImageFile>.
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('6', 'Conejo', 'A Flash game.', 'conejo.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('7', 'Dattack', 'A Flash game.', 'dattack.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('8', 'Detroiter', 'A Flash game.', 'detroiter.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('9', 'Jackpot', 'A Flash game.', 'jackpot.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('10', 'Jewels', 'A Flash game.', 'jewels.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('11', 'Memory', 'A Flash game.', 'memory.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('12', 'Pacman', 'A Flash game.', 'pacman.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('13', 'Slide Puzzle', 'A Flash game.', 'spuzzle.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('14', 'Pong', 'A Flash game.', 'pong.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('15', 'Cube', 'A Flash game.', 'rcube.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('16', 'Tetris', 'A Flash game.', 'tetris.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('17', 'Word Search', 'A Flash game.', 'wsearches.gif')
[[GO]]
INSERT INTO Games (GameID, GameName, Description, ImageFile) VALUES('18', 'Rally', 'A Flash game.', 'tdrally.gif')
