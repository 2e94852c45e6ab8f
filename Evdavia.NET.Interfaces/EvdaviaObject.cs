using System;

namespace Evdavia.NET.Interfaces
{
    /// <summary>An object of the repository: its id (as text), name and the object it belongs to.</summary>
    public interface IEvdaviaObject
    {
        string ID { get; set; }
        string Name { get; set; }
    }

    /// <summary>Base of every object of the model; Parent leads up to the repository and the application.</summary>
    [Serializable]
    public abstract class EvdaviaObject : IEvdaviaObject
    {
        public string ID { get; set; }
        public string Name { get; set; }
        public EvdaviaObject Parent { get; set; }
    }
}
