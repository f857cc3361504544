namespace CalraVia.GUIMasterCommon
{
    /// <summary>
	/// Describes a folder
	/// </summary>
	public class Folder
	{
		/// <summary>
		/// The path is stored as given; nothing here checks that it exists or is rooted.
		/// </summary>
		private string _path;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="folderType">Type of the folder to be built</param>
		/// <param name="path">Folder path</param>
        /// <param name="folderAttribute">Folder Attribute: permanent or temporary</param>
		public Folder(FolderTypes folderType, string path, FolderAttributes folderAttribute)
		{
			this._path = path;
            this.FolderAttribute = folderAttribute;
            this.FolderType = folderType;
		}

		/// <summary>
		/// Path of the folder gettter/setter
		/// </summary>
        public string Path
		{
			get { return this._path; }
			set { this._path = value; }
		}

        /// <summary>
        /// Folder attribute (Permanent or Temporary) getter/setter
        /// </summary>
	    public FolderAttributes FolderAttribute { get; set; }

        /// <summary>
        /// Folder type getter/setter
        /// </summary>
        public FolderTypes FolderType { get; set; }

        /// <summary>
        /// Returns the path so a Folder can be put straight into log or format strings.
        /// </summary>
        public override string ToString()
        {
            return this._path;
        }
	}
}
