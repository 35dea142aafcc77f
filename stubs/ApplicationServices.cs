// Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.ApplicationServices and .EditorInput): documents
// held in memory, with no drawing files and no display.
using System;
using System.Collections;
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public sealed class Application
    {
        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();
    }

    public class DocumentCollection : IEnumerable
    {
        readonly List<Document> documents = new List<Document>();
        Document active;

        /// <summary>Making a document active also makes its database the working one, as switching documents does.</summary>
        public Document MdiActiveDocument
        {
            get => active;
            set { active = value; HostApplicationServices.WorkingDatabase = value?.Database; }
        }

        /// <summary>Opens a new document with an empty drawing; the template is not read.</summary>
        public Document Add(string templateFileName)
        {
            var document = new Document(new Database(true, false));
            documents.Add(document);
            return document;
        }

        public IEnumerator GetEnumerator() => documents.GetEnumerator();
    }

    public class Document
    {
        internal Document(Database database) { Database = database; }
        public Database Database { get; }
        public Editor Editor { get; } = new Editor();
        public DocumentLock LockDocument() => new DocumentLock();
    }

    public class DocumentLock : IDisposable
    {
        public void Dispose() { }
    }
}

namespace Autodesk.AutoCAD.EditorInput
{
    /// <summary>The command line: messages go to the console.</summary>
    public class Editor
    {
        internal Editor() { }
        public void WriteMessage(string message) => Console.Write(message);
    }
}
