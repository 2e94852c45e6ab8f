using System.IO;
using System.Linq;

namespace Evdavia.NET.Publishing
{
    /// <summary>The distribution instructions of one folder: the .rul files in it.</summary>
    public class PublishingDirectivesManager
    {
        private const string Extension = ".rul";
        private readonly string _path;

        public PublishingDirectivesManager(string path)
        {
            _path = path.EndsWith("\\") || path.EndsWith("/") ? path : path + Path.DirectorySeparatorChar;
        }

        /// <summary>The full path of each instruction file (the folder as given, then the file name); none when the folder is missing.</summary>
        public string[] FileList()
        {
            if (!Directory.Exists(_path)) return new string[0];
            return Directory.GetFiles(_path, "*" + Extension).Select(f => _path + Path.GetFileName(f)).OrderBy(f => f).ToArray();
        }

        public void DeleteDirective(string name)
        {
            File.Delete(FileOf(name));
        }

        public void RenameDirective(string oldName, string newName)
        {
            File.Move(FileOf(oldName), FileOf(newName));
        }

        private string FileOf(string name) => _path + (name.EndsWith(Extension) ? name : name + Extension);
    }
}
