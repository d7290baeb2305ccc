/*
 * Holds a stored file with its display name, size, file name, file type, creation time, notice,
 * raw content bytes, category, virtual folder number and a shortcut flag. String setters turn null
 * into an empty string, and every setter calls OnPropertyChanged. The copy constructor fills a new
 * instance from an existing one property by property.
 */
using Finanzmanager.Model.Base;
using System;

namespace Finanzmanager.Model {
    public class Document : ModelBase {
        #region Default Values

        private string _Name = string.Empty;
        private long _Lenght;
        private string _FileName = string.Empty;
        private string _FileType = string.Empty;
        /// <summary>
        /// Defaults to the construction time; the copy constructor overwrites it with the source's
        /// value.
        /// </summary>
        private DateTime _CreatedOn = DateTime.Now;
        private string _Notice = string.Empty;
        /// <summary>
        /// Null until content is assigned. Lenght is a separate value that callers set and is never
        /// computed from these bytes.
        /// </summary>
        private byte[] _Content;
        private CategoryBase _Category;
        private bool _IsFileShortcut = false;
        private int _VirtualFolderId;

        #endregion //Default Values

        public Document() : base() { }

        /// <summary>
        /// Content is an array, so the copy refers to the same byte array as the source, and
        /// changing bytes in one shows in the other. Category is shared by reference as well.
        /// </summary>
        public Document(Document Document) {
            _OnInitialize = true;
            ID = Document.ID;
            Name = Document.Name;
            Lenght = Document.Lenght;
            Notice = Document.Notice;
            Content = Document.Content;
            FileName = Document.FileName;
            FileType = Document.FileType;
            Category = Document.Category;
            CreatedOn = Document.CreatedOn;
            IsFileShortcut = Document.IsFileShortcut;
            VirtualFolderId = Document.VirtualFolderId;
            _OnInitialize = false;
        }

        public string Name {
            get { return _Name; }
            set {
                if (value == null) { value = string.Empty; }
                _Name = value;
                OnPropertyChanged(nameof(Name));
            }
        }

        public long Lenght {
            get { return _Lenght; }
            set {
                _Lenght = value;
                OnPropertyChanged(nameof(Lenght));
            }
        }

        public string FileName {
            get { return _FileName; }
            set {
                if (value == null) { value = string.Empty; }
                _FileName = value;
                OnPropertyChanged(nameof(FileName));
            }
        }

        public string FileType {
            get { return _FileType; }
            set {
                if (value == null) { value = string.Empty; }
                _FileType = value;
                OnPropertyChanged(nameof(FileType));
            }
        }

        public DateTime CreatedOn {
            get { return _CreatedOn; }
            set {
                _CreatedOn = value;
                OnPropertyChanged(nameof(CreatedOn));
            }
        }

        public string Notice {
            get { return _Notice; }
            set {
                if (value == null) { value = string.Empty; }
                _Notice = value;
                OnPropertyChanged(nameof(Notice));
            }
        }

        /// <summary>
        /// Stores the array without copying it, so the caller and this document share the same
        /// bytes.
        /// </summary>
        public byte[] Content {
            get { return _Content; }
            set {
                _Content = value;
                OnPropertyChanged(nameof(Content));
            }
        }

        public bool IsFileShortcut {
            get { return _IsFileShortcut; }
            set {
                _IsFileShortcut = value;
                OnPropertyChanged(nameof(IsFileShortcut));
            }
        }

        /// <summary>
        /// Typed as CategoryBase, so any category subtype can be assigned.
        /// </summary>
        public CategoryBase Category {
            get { return _Category; }
            set {
                _Category = value;
                OnPropertyChanged(nameof(Category));
            }
        }

        public int VirtualFolderId {
            get { return _VirtualFolderId; }
            set {
                _VirtualFolderId = value;
                OnPropertyChanged(nameof(VirtualFolderId));
            }
        }
    }
}
