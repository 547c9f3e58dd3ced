// Stand-in of the CAD host's API: base of the drawing's objects (object id, extension dictionary).
using System;
using System.Threading;

namespace Topomatic.Dwg
{
    /// <summary>An object of a drawing: a unique object id and an optional extension dictionary.</summary>
    public class DwgObject : IDisposable
    {
        private static long s_lastId;
        private DwgDictionary _extensionDictionary;

        public DwgObject()
        {
            ObjectID = Interlocked.Increment(ref s_lastId);
        }

        public long ObjectID { get; private set; }

        /// <summary>Gives a reloaded object the id it was saved with (ids handed out later stay above it).</summary>
        internal void RestoreObjectID(long id)
        {
            if (id <= 0) return;
            ObjectID = id;
            long last;
            while ((last = Interlocked.Read(ref s_lastId)) < id && Interlocked.CompareExchange(ref s_lastId, id, last) != last)
            {
            }
        }

        public bool HasExtensionDictionary
        {
            get { return _extensionDictionary != null; }
        }

        /// <summary>Creates the extension dictionary; an existing one is kept.</summary>
        public void CreateExtensionDictionary()
        {
            if (_extensionDictionary == null) _extensionDictionary = new DwgDictionary();
        }

        /// <summary>Returns the extension dictionary, or Nothing when none was created.</summary>
        public DwgDictionary GetExtensionDictionary()
        {
            return _extensionDictionary;
        }

        public bool IsDisposed { get; private set; }

        public void Dispose()
        {
            if (IsDisposed) return;
            Dispose(true);
            IsDisposed = true;
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }
    }
}
