namespace CalraVia.Core.FileManagement
{
    /// <summary>
    /// A file the program hands on (to a device, to a converter's caller), with the password that
    /// opens it when it is an archive.
    /// </summary>
    public class BTFileInfo
    {
        public BTFileInfo(string fullPath, string password)
        {
            FullPath = fullPath;
            Password = password;
        }

        public string FullPath { get; private set; }

        public string Password { get; private set; }
    }
}
