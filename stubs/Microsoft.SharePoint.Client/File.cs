// Stand-in for Microsoft.SharePoint.Client.File (SharePoint CSOM, not served here): a file of the in-memory farm,
// with its content, check-out state, versions and upload sessions.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Net;

namespace Microsoft.SharePoint.Client
{
    public class File : ClientObject
    {
        private readonly Dictionary<Guid, MemoryStream> _uploads = new Dictionary<Guid, MemoryStream>();
        private FileVersion _checkedIn;
        private User _modifiedBy;

        public File(ClientRuntimeContext context) : base(context)
        {
            Versions = new FileVersionCollection(context);
            CheckedOutByUser = new User(context) { Missing = true };
        }

        public string Name { get; internal set; }

        public string ServerRelativeUrl { get; internal set; }

        private byte[] _content;

        /// <summary>The content; a file read from a server (ServerFarm) fetches it on first use.</summary>
        internal byte[] Content
        {
            get
            {
                if (_content == null && ContentSource != null)
                {
                    _content = ContentSource();
                    ContentSource = null;
                }
                return _content;
            }
            set
            {
                _content = value;
                ContentSource = null;
                ContentChanged = true;
            }
        }

        internal Func<byte[]> ContentSource { get; set; }

        /// <summary>Set when the content is replaced, until the server has taken it.</summary>
        internal bool ContentChanged { get; set; }

        /// <summary>The size the server reports while the content is not fetched.</summary>
        internal long ServerLength { get; set; }

        public long Length => ContentSource != null ? ServerLength : Content?.LongLength ?? 0;

        internal Folder ParentFolder { get; set; }

        private ListItem _listItemAllFields;

        public Guid UniqueId { get; internal set; } = Guid.NewGuid();

        /// <summary>False for a file the server does not hold; loading only Exists of such a file does not fail.</summary>
        public bool Exists => !Missing;

        public string ETag => "\"{" + UniqueId.ToString().ToUpperInvariant() + "}," + UIVersion + "\"";

        public CheckOutType CheckOutType { get; internal set; } = CheckOutType.None;

        /// <summary>The user holding the check-out; a null server object when the file is not checked out.</summary>
        public User CheckedOutByUser { get; internal set; }

        public string CheckInComment { get; private set; } = string.Empty;

        public int MajorVersion { get; internal set; } = 1;

        public int MinorVersion { get; internal set; }

        public int UIVersion => MajorVersion * 512 + MinorVersion;

        public string UIVersionLabel => MajorVersion + "." + MinorVersion;

        public DateTime TimeLastModified { get; private set; } = DateTime.UtcNow;

        public User ModifiedBy => _modifiedBy ?? (_modifiedBy = CurrentUser());

        /// <summary>The earlier versions, kept when versioning is on and a new version is made.</summary>
        public FileVersionCollection Versions { get; }

        /// <summary>The file's list item, made in the library on first use.</summary>
        public ListItem ListItemAllFields
        {
            get
            {
                if ((_listItemAllFields == null || _listItemAllFields.Missing) && ParentFolder?.ParentList != null && !Missing)
                {
                    ListItem made = ParentFolder.ParentList.AddItem(new ListItemCreationInformation());
                    if (_listItemAllFields != null)
                    {
                        // the item asked for while the file was missing becomes the new file's item
                        made.RemoveFromParent();
                        _listItemAllFields.Missing = false;
                        _listItemAllFields.Id = made.Id;
                        _listItemAllFields.ParentList = made.ParentList;
                        _listItemAllFields.ContentType = made.ContentType;
                        made = ParentFolder.ParentList.Items.AddItem(_listItemAllFields);
                    }
                    _listItemAllFields = made;
                    _listItemAllFields.File = this;
                    _listItemAllFields["FileLeafRef"] = Name;
                    _listItemAllFields["FileRef"] = ServerRelativeUrl;
                }
                if (_listItemAllFields == null && Missing)
                {
                    // as on the server, the item of a missing file fails when it is loaded (ListItem.Loaded), not when it is named
                    _listItemAllFields = new ListItem(Context) { Missing = true, MissingMessage = $"Cannot read the item of \"{ServerRelativeUrl}\": File Not Found." };
                }
                if (_listItemAllFields == null)
                {
                    Found("read the item of");
                }
                return _listItemAllFields ?? new ListItem(Context) { Missing = true };
            }
            internal set => _listItemAllFields = value;
        }

        /// <summary>The file's list item if it has been made.</summary>
        internal ListItem ItemIfMade => _listItemAllFields;

        internal override void Loaded(LambdaExpression[] retrievals)
        {
            // As on the server, a missing file may be asked whether it exists; anything else fails. A file the model of a
            // server's context lacks is looked up on the server again: it may have been written there since.
            if (Missing && !((Context as ClientContext)?.Server?.Find(this) ?? false) && !(retrievals.Length > 0 && retrievals.All(r => ((r.Body as UnaryExpression)?.Operand ?? r.Body) is MemberExpression m && m.Member.Name == nameof(Exists))))
            {
                InMemoryFarm.Fail("File Not Found.", "System.IO.FileNotFoundException");
            }
            base.Loaded(retrievals);
        }

        public ClientResult<Stream> OpenBinaryStream() => new ClientResult<Stream>(Found("open") ? new MemoryStream(Content ?? new byte[0], false) : null);

        /// <summary>Makes the current minor version the next major one, approved.</summary>
        public void Publish(string comment)
        {
            MajorVersion++;
            MinorVersion = 0;
            ListItemAllFields["_ModerationStatus"] = (int)ModerationStatus.Approved;
        }

        /// <summary>Takes the published version back to a draft, or withdraws a pending approval.</summary>
        public void UnPublish(string comment)
        {
            MinorVersion = 1;
            ListItemAllFields["_ModerationStatus"] = (int)ModerationStatus.Draft;
        }

        public void CheckOut()
        {
            if (!Found("check out"))
            {
                return;
            }
            if (CheckOutType != CheckOutType.None)
            {
                InMemoryFarm.Fail($"The file \"{ServerRelativeUrl}\" is checked out for editing by {CheckedOutByUser.Title}.", "Microsoft.SharePoint.SPFileCheckOutException");
                return;
            }
            _checkedIn = Snapshot();
            CheckOutType = CheckOutType.Online;
            CheckedOutByUser = CurrentUser();
        }

        /// <summary>Checks the file in: a minor or major version follows the checked-in one; an overwrite keeps its number.</summary>
        public void CheckIn(string comment, CheckinType checkInType)
        {
            if (!Found("check in"))
            {
                return;
            }
            if (CheckOutType == CheckOutType.None)
            {
                InMemoryFarm.Fail($"The file \"{ServerRelativeUrl}\" is not checked out.", "Microsoft.SharePoint.SPFileCheckOutException");
                return;
            }
            if (checkInType != CheckinType.OverwriteCheckIn)
            {
                KeepVersion(_checkedIn);
                NextVersion(checkInType == CheckinType.MajorCheckIn);
            }
            CheckInComment = comment ?? string.Empty;
            EndCheckOut();
            Modified();
        }

        /// <summary>Discards the check-out and the changes made under it.</summary>
        public void UndoCheckOut()
        {
            if (Found("undo the check-out of") && CheckOutType != CheckOutType.None)
            {
                Content = _checkedIn.Content;
            }
            EndCheckOut();
        }

        public ClientResult<long> StartUpload(Guid uploadId, Stream stream)
        {
            _uploads[uploadId] = new MemoryStream();
            return ContinueUpload(uploadId, 0, stream);
        }

        /// <summary>Appends a slice; the offset must be the length uploaded so far.</summary>
        public ClientResult<long> ContinueUpload(Guid uploadId, long fileOffset, Stream stream)
        {
            if (!_uploads.TryGetValue(uploadId, out MemoryStream upload) || upload.Length != fileOffset)
            {
                _uploads.Remove(uploadId);
                InMemoryFarm.Fail("The upload session was not found or the file offset does not match.", "Microsoft.SharePoint.Client.InvalidClientQueryException");
                return new ClientResult<long>(fileOffset);
            }
            stream.CopyTo(upload);
            return new ClientResult<long>(upload.Length);
        }

        /// <summary>Appends the last slice and makes the uploaded bytes the file's content.</summary>
        public File FinishUpload(Guid uploadId, long fileOffset, Stream stream)
        {
            ContinueUpload(uploadId, fileOffset, stream);
            if (_uploads.TryGetValue(uploadId, out MemoryStream upload))
            {
                SetContent(upload.ToArray());
                _uploads.Remove(uploadId);
            }
            return this;
        }

        public void CancelUpload(Guid uploadId) => _uploads.Remove(uploadId);

        public void MoveTo(string newUrl, MoveOperations flags) => CopyOrMove(newUrl, (flags & MoveOperations.Overwrite) != 0, true);

        public void MoveToUsingPath(ResourcePath newPath, MoveOperations moveOperations) => MoveTo(newPath.DecodedUrl, moveOperations);

        public void CopyTo(string strNewUrl, bool bOverWrite) => CopyOrMove(strNewUrl, bOverWrite, false);

        public void CopyToUsingPath(ResourcePath destPath, bool overwrite) => CopyTo(destPath.DecodedUrl, overwrite);

        /// <summary>Moves the file into its site collection's recycle bin.</summary>
        public ClientResult<Guid> Recycle()
        {
            RecycleBinItem item = new RecycleBinItem(Context)
            {
                Id = Guid.NewGuid(), Title = Name, LeafName = Name, Size = Length, DeletedDate = DateTime.UtcNow, Author = ModifiedBy, DeletedBy = CurrentUser(),
                DirName = ParentFolder?.ServerRelativeUrl.TrimStart('/'),
            };
            if (Found("recycle"))
            {
                Site()?.RecycleBin.AddItem(item);
                DeleteObject();
            }
            return new ClientResult<Guid>(item.Id);
        }

        public void DeleteObject()
        {
            _listItemAllFields?.RemoveFromParent();
            _listItemAllFields = null;
            RemoveFromParent();
        }

        /// <summary>Reads a file by HTTP GET; a file of the in-memory farm is read from the farm.</summary>
        public static FileInformation OpenBinaryDirect(ClientContext context, string serverRelativeUrl)
        {
            if (!InMemoryFarm.Holds(context.Url))
            {
                WebRequest request = WebRequest.Create(new Uri(new Uri(context.Url), serverRelativeUrl));
                request.Credentials = context.Credentials;
                return new FileInformation(request.GetResponse().GetResponseStream());
            }
            string url = Uri.UnescapeDataString(serverRelativeUrl);
            File file = InMemoryFarm.FindSite(context.Url)?.AllWebs().SelectMany(w => w.AllFiles()).FirstOrDefault(f => f.ServerRelativeUrl.Equals(url, StringComparison.OrdinalIgnoreCase));
            return file != null ? new FileInformation(file.OpenBinaryStream().Value) : throw new WebException("The remote server returned an error: (404) Not Found.");
        }

        /// <summary>Writes a file by HTTP PUT; a file of the in-memory farm is written to the farm.</summary>
        public static void SaveBinaryDirect(ClientContext context, string serverRelativeUrl, Stream stream, bool overwriteIfExists)
        {
            if (!InMemoryFarm.Holds(context.Url))
            {
                WebRequest request = WebRequest.Create(new Uri(new Uri(context.Url), serverRelativeUrl));
                request.Method = "PUT";
                request.Credentials = context.Credentials;
                using (Stream body = request.GetRequestStream())
                {
                    stream.CopyTo(body);
                }
                request.GetResponse().Dispose();
                return;
            }
            string url = Uri.UnescapeDataString(serverRelativeUrl);
            Folder folder = InMemoryFarm.FindSite(context.Url)?.FolderAt(url.Substring(0, url.LastIndexOf('/')));
            folder?.Files.Add(new FileCreationInformation { Url = url, ContentStream = stream, Overwrite = overwriteIfExists });
            if (folder == null)
            {
                InMemoryFarm.Fail("The remote server returned an error: (409) Conflict.");
            }
            InMemoryFarm.Execute();
        }

        /// <summary>Replaces the content: a new version unless the file is checked out.</summary>
        internal void SetContent(byte[] content)
        {
            if (CheckOutType == CheckOutType.None && Content != null)
            {
                KeepVersion(Snapshot());
                NextVersion(ParentFolder?.ParentList?.EnableMinorVersions != true);
            }
            Content = content;
            Modified();
        }

        private void CopyOrMove(string newUrl, bool overwrite, bool move)
        {
            string url = newUrl.StartsWith("/") ? newUrl : ParentFolder?.ParentList?.ParentWeb?.ServerRelativeUrl.TrimEnd('/') + "/" + newUrl;
            string name = url.Substring(url.LastIndexOf('/') + 1);
            Folder folder = Found(move ? "move" : "copy") ? Site()?.FolderAt(url.Substring(0, url.LastIndexOf('/'))) : null;
            File existing = folder?.Files.FirstOrDefault(f => f.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (folder == null || (existing != null && existing != this && !overwrite))
            {
                InMemoryFarm.Fail(folder == null ? "File Not Found." : $"A file with the name {url} already exists.", folder == null ? "System.IO.FileNotFoundException" : "Microsoft.SharePoint.SPFileCollisionException");
                return;
            }
            if (!move)
            {
                folder.Files.Add(new FileCreationInformation { Url = url, Content = Content, Overwrite = true });
                return;
            }
            // A move keeps the file (its id, versions and check-out state); its item follows it within the list.
            if (existing != this)
            {
                existing?.DeleteObject();
                if (ParentFolder.ParentList != folder.ParentList)
                {
                    _listItemAllFields?.RemoveFromParent();
                    _listItemAllFields = null;
                }
                RemoveFromParent();
                ParentFolder = folder;
                folder.Files.AddItem(this);
            }
            Name = name;
            ServerRelativeUrl = url;
            if (_listItemAllFields != null)
            {
                _listItemAllFields["FileLeafRef"] = name;
                _listItemAllFields["FileRef"] = url;
            }
        }

        private Site Site() => InMemoryFarm.SiteOf(Context);

        private bool Found(string operation)
        {
            if (Missing)
            {
                InMemoryFarm.Fail($"Cannot {operation} \"{ServerRelativeUrl}\": File Not Found.", "System.IO.FileNotFoundException");
            }
            return !Missing;
        }

        private User CurrentUser()
        {
            User user = (ParentFolder?.ParentList?.ParentWeb ?? new Web(Context)).CurrentUser;
            user.Loaded();
            return user;
        }

        private FileVersion Snapshot() => new FileVersion(Context)
        {
            ID = UIVersion, VersionLabel = UIVersionLabel, Content = Content, Created = TimeLastModified, CreatedBy = ModifiedBy, CheckInComment = CheckInComment,
            Url = HistoryUrl(UIVersion),
        };

        /// <summary>The URL below the web of the file's version with the id (major * 512 + minor): _vti_history/&lt;id&gt;/&lt;file below the web&gt;.</summary>
        internal string HistoryUrl(int versionId) => "_vti_history/" + versionId + ServerRelativeUrl.Substring((ParentFolder?.ParentList?.ParentWeb?.ServerRelativeUrl.TrimEnd('/') ?? string.Empty).Length);

        private void KeepVersion(FileVersion version)
        {
            if (ParentFolder?.ParentList?.EnableVersioning == true && version != null)
            {
                Versions.AddItem(version);
            }
        }

        private void NextVersion(bool major)
        {
            MajorVersion += major ? 1 : 0;
            MinorVersion = major ? 0 : MinorVersion + 1;
        }

        private void EndCheckOut()
        {
            CheckOutType = CheckOutType.None;
            CheckedOutByUser = new User(Context) { Missing = true };
            _checkedIn = null;
        }

        private void Modified()
        {
            TimeLastModified = DateTime.UtcNow;
            _modifiedBy = CurrentUser();
        }
    }
}
