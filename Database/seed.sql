-- Seed data of a fresh installation of the main ("Cyrefen") database.
--
-- Administrator account:  user name  admin   password  admin   (UserType 0 = Administrator)
-- Change the password after the first login (Users screen).
--
-- No registration row and no licence value are seeded: the login refuses every user until
-- stp_IsApplicationRegistered finds a row for this computer (env COMPUTERNAME), and no key exists
-- for this project. A test's own setup (or a person trying the site, by hand) adds that row:
--   psql -d cyrefen -c "INSERT INTO registration (computername, regkey) VALUES ('<COMPUTERNAME>', 'local trial')"

INSERT INTO users (username, password, usertype, usercaption, language, uidirection, uitheme)
VALUES ('admin', crypt('admin', gen_salt('bf')), 0, 'Administrator', 'eng', 'ltr', 'blue');

-- English user-interface strings (Stp_getUserDictionary, section Interface). LoadingData is read
-- by Default.aspx and Presentation.aspx (Fixed/Language/@LoadingData).
INSERT INTO dictionary (langid, section, id, name) VALUES
    ('eng', 'Interface', 'LoadingData', 'Loading...'),
    ('eng', 'Interface', 'Login', 'Login'),
    ('eng', 'Interface', 'Logout', 'Logout'),
    ('eng', 'Interface', 'UserName', 'User name'),
    ('eng', 'Interface', 'Password', 'Password'),
    ('eng', 'Interface', 'LoginFailed', 'Wrong user name or password'),
    ('eng', 'Interface', 'SystemNotRegistered', 'The system is not registered'),
    ('eng', 'Interface', 'Save', 'Save'),
    ('eng', 'Interface', 'Save As', 'Save as'),
    ('eng', 'Interface', 'Cancel', 'Cancel'),
    ('eng', 'Interface', 'Close', 'Close'),
    ('eng', 'Interface', 'New', 'New'),
    ('eng', 'Interface', 'Edit', 'Edit'),
    ('eng', 'Interface', 'Copy', 'Copy'),
    ('eng', 'Interface', 'Delete', 'Delete'),
    ('eng', 'Interface', 'DeleteConfirm', 'Delete the selected record?'),
    ('eng', 'Interface', 'Refresh', 'Refresh'),
    ('eng', 'Interface', 'Search', 'Search'),
    ('eng', 'Interface', 'Filter', 'Filter'),
    ('eng', 'Interface', 'Print', 'Print'),
    ('eng', 'Interface', 'Export', 'Export'),
    ('eng', 'Interface', 'Next', 'Next'),
    ('eng', 'Interface', 'Previous', 'Previous'),
    ('eng', 'Interface', 'Yes', 'Yes'),
    ('eng', 'Interface', 'No', 'No'),
    ('eng', 'Interface', 'OK', 'OK'),
    ('eng', 'Interface', 'Id', 'Id'),
    ('eng', 'Interface', 'Name', 'Name'),
    ('eng', 'Interface', 'Description', 'Description'),
    ('eng', 'Interface', 'SavedSuccessfully', 'Saved successfully'),
    ('eng', 'Interface', 'DeletedSuccessfully', 'Deleted successfully'),
    ('eng', 'Interface', 'Home', 'Home'),
    ('eng', 'Interface', 'Reports', 'Reports'),
    ('eng', 'Interface', 'PublicReports', 'Public reports'),
    ('eng', 'Interface', 'PrivateReports', 'Private reports'),
    ('eng', 'Interface', 'PublicReportGroup', 'Public report groups'),
    ('eng', 'Interface', 'PrivateReportGroup', 'Private report groups'),
    ('eng', 'Interface', 'PublicReport', 'Public report'),
    ('eng', 'Interface', 'PrivateReport', 'Private report'),
    ('eng', 'Interface', 'GroupName', 'Group'),
    ('eng', 'Interface', 'User', 'Users'),
    ('eng', 'Interface', 'UserCaption', 'Caption'),
    ('eng', 'Interface', 'UserType', 'User type'),
    ('eng', 'Interface', 'Profile', 'Profiles'),
    ('eng', 'Interface', 'ProfileName', 'Profile'),
    ('eng', 'Interface', 'DataSource', 'Data sources'),
    ('eng', 'Interface', 'DataSourceConnection', 'Data source connections'),
    ('eng', 'Interface', 'ConnectionString', 'Connection string'),
    ('eng', 'Interface', 'Provider', 'Provider'),
    ('eng', 'Interface', 'UserSettings', 'User settings'),
    ('eng', 'Interface', 'Language', 'Language'),
    ('eng', 'Interface', 'UIDirection', 'Direction'),
    ('eng', 'Interface', 'UITheme', 'Theme'),
    ('eng', 'Interface', 'About', 'About'),
    ('eng', 'Interface', 'Impersonate', 'Impersonate'),
    ('eng', 'Interface', 'StopImpersonate', 'Stop impersonating'),
    ('eng', 'Interface', 'Dashboard', 'Dashboard'),
    ('eng', 'Interface', 'Analysis', 'Analysis'),
    ('eng', 'Interface', 'Presentation', 'Presentation'),
    ('eng', 'Interface', 'Cubes', 'Cubes'),
    ('eng', 'Interface', 'Dimensions', 'Dimensions'),
    ('eng', 'Interface', 'Measures', 'Measures'),
    ('eng', 'Interface', 'Rows', 'Rows'),
    ('eng', 'Interface', 'Columns', 'Columns'),
    ('eng', 'Interface', 'Filters', 'Filters'),
    ('eng', 'Interface', 'NoData', 'No data'),
    ('eng', 'Interface', 'Error', 'Error'),
    ('eng', 'Interface', 'SessionEnded', 'Your session has ended. Please log in again.');
