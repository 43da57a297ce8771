using System.Collections;

namespace MagicFolderCreator
{
    /// <summary>
    /// Topics keyed by their Value; adding a value that is already there keeps the first.
    /// </summary>
    public class TopicDictionary : DictionaryBase
    {
        public Topic this[string key]
        {
            get { return (Topic)Dictionary[key]; }
        }

        public ICollection Keys
        {
            get { return Dictionary.Keys; }
        }

        public void Add(string key, Topic value)
        {
            if (!Dictionary.Contains(key))
            {
                Dictionary.Add(key, value);
            }
        }
    }
}
