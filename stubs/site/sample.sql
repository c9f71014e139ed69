-- Sample data of the stand-in site: portal 0, its users, five tabs with a DocView module each,
-- a collection tree with an entry of each viewer type, categories and grants.
INSERT INTO Portals VALUES (0, 'Documents', 'Portals/0', 'localhost');
INSERT INTO HostSettings VALUES ('GUID', '6f1c2a4e-0b7d-4c61-9e2f-3a5b8d9c0e11');
INSERT INTO Users VALUES (1, 0, 'host', 'Host Account', 'host@example.test', 1, 1),
  (2, 0, 'admin', 'Portal Administrator', 'admin@example.test', 0, 1),
  (3, 0, 'user', 'Registered User', 'user@example.test', 0, 0);
INSERT INTO Tabs VALUES (1, 0, 'Library'), (2, 0, 'Readme'), (3, 0, 'Library (Ajax)'), (4, 0, 'Library (document view)'), (5, 0, 'Scratch');
INSERT INTO Modules VALUES (1, 1, 'Document Library', 0), (2, 2, 'Readme', 0), (3, 3, 'Document Library (Ajax)', 0), (4, 4, 'Document Library (ViewDoc)', 0), (5, 5, 'Scratch Library', 0);
INSERT INTO ModuleControls VALUES ('', 'DesktopModules/Welnovel/DMX/Addons/DocView/Dispatch.ascx'),
  ('Settings', 'DesktopModules/Welnovel/DMX/Addons/DocView/Settings.ascx'),
  ('License', 'DesktopModules/Welnovel/DMX/Addons/DocView/License.ascx');
INSERT INTO ModuleSettings VALUES (1, 'RootId', '1'), (2, 'RootId', '4'), (3, 'RootId', '1'), (4, 'RootId', '1'), (5, 'RootId', '1'),
  (3, 'ControlToLoad', 'welnovel/dmx/addons/docview/viewdocajax.ascx'), (4, 'ControlToLoad', 'welnovel/dmx/addons/docview/viewdoc.ascx');
INSERT INTO DMX_Extensions VALUES (0, 'File.Text', 'txt;text', 0), (0, 'File.Xml', 'xml', 0), (0, 'File.Htm', 'htm;html', 0),
  (0, 'File.Microsoft_Word', 'docx;doc', 0), (0, 'File.Gif', 'gif', 0), (0, 'File.Jpg', 'jpg;jpeg', 0), (0, 'File.Png', 'png', 0),
  (0, 'File.Tiff', 'tif;tiff', 0), (0, 'File.Bmp', 'bmp', 0), (0, 'File.Adobe_Acrobat', 'pdf', 0), (0, 'File.Avi', 'avi', 0),
  (0, 'File.Wmv', 'wmv', 0), (0, 'File.Internal', 'key', 1);
INSERT INTO DMX_Entries (EntryId, PortalId, CollectionId, Title, EntryType, OriginalFileName, StoredFileName, FileSize, Remarks) VALUES
  (1, 0, 0, 'Library', 'Collection', '', '', 0, 'All documents'),
  (2, 0, 1, 'Reports', 'Collection', '', '', 0, 'Yearly and quarterly reports'),
  (3, 0, 2, 'Archive', 'Collection', '', '', 0, ''),
  (4, 0, 1, 'Readme', 'File.Text', 'readme.txt', 'readme.txt', 60, 'Start here'),
  (5, 0, 1, 'Configuration', 'File.Xml', 'config.xml', 'config.xml', 62, ''),
  (6, 0, 1, 'Welcome page', 'File.Htm', 'welcome.htm', 'welcome.htm', 122, ''),
  (7, 0, 2, 'Quarterly report', 'File.Microsoft_Word', 'sample.docx', 'sample.docx', 1876, 'Word document with a picture'),
  (8, 0, 2, 'Logo (gif)', 'File.Gif', 'sample.gif', 'sample.gif', 96, ''),
  (9, 0, 2, 'Photo (jpg)', 'File.Jpg', 'sample.jpg', 'sample.jpg', 732, ''),
  (10, 0, 2, 'Chart (png)', 'File.Png', 'sample.png', 'sample.png', 190, ''),
  (11, 0, 2, 'Scan (tiff)', 'File.Tiff', 'sample.tif', 'sample.tif', 3354, ''),
  (12, 0, 2, 'Drawing (bmp)', 'File.Bmp', 'sample.bmp', 'sample.bmp', 3254, ''),
  (13, 0, 2, 'Manual (pdf)', 'File.Adobe_Acrobat', 'sample.pdf', 'sample.pdf', 193, ''),
  (14, 0, 3, 'Clip (avi)', 'File.Avi', 'sample.avi', 'sample.avi', 16, ''),
  (15, 0, 3, 'Clip (wmv)', 'File.Wmv', 'sample.wmv', 'sample.wmv', 16, ''),
  (16, 0, 1, 'Raw data', 'File.Unknown', 'data.xyz', 'data.xyz', 15, ''),
  (17, 0, 1, 'Private notes', 'File.Text', 'private.txt', 'private.txt', 14, 'Only the registered user may read this'),
  (18, 0, 2, 'Poster (large png)', 'File.Png', 'large.png', 'large.png', 2260, '');
INSERT INTO DMX_Permissions VALUES (0, 0, -1, 1, 0), (0, 0, 2, 1, 1), (0, 17, 3, 1, 0);
INSERT INTO DMX_Categories VALUES (1, 0, 0, 'Finance', 0), (2, 0, 1, 'Budgets', 0), (3, 0, 0, 'Marketing', 1);
INSERT INTO DMX_EntryCategories VALUES (7, 1), (2, 1), (10, 2), (4, 3), (18, 3);
