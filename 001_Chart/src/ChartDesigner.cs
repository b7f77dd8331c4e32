using System;
using EnvDTE;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Collections;
using System.IO;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.ComponentModel.Design;

namespace Chart
{
    /// <summary>
    /// Adds a "Help..." command to the control's right-click menu at design time; the command finds
    /// ChartHelp.chm next to the open solution's projects and opens it.
    /// </summary>
    public class ChartDesigner : ControlDesigner
    {   
        #region переменные
        public string folder;
        #endregion переменные
        /// <summary>
        /// Built once in the constructor and returned on every Verbs call, so the same command
        /// object is reused.
        /// </summary>
        private DesignerVerbCollection verbs = new DesignerVerbCollection();

        /// <summary>
        /// Метод осуществялет получение контрольного указателя для доступа 
        /// к общей базе данных системы.
        /// </summary>
        /// <param name="reserved">Зарезервировано для будующих расширений.</param>
        /// <param name="prot">Контрольный указатель (реализующий интерфейс IRunningObjectTable ) для доступа к таблице запущеных процессов.</param>
        [DllImport("ole32.dll")]
        public static extern int GetRunningObjectTable(
            int reserved,
            out System.Runtime.InteropServices.UCOMIRunningObjectTable prot);

        /// <summary>
        /// Метод возвращает объект контекста привязки, который хранит сведения об операциях привязки.
        /// </summary>
        /// <param name="reserved">Зарезервировано.</param>
        /// <param name="ppbc">Возвращаемый указатель на контекст привязки(реализующий интерфейс IBindCtx.)</param>
        [DllImport("ole32.dll")]
        public static extern int CreateBindCtx(
            int reserved,
            out System.Runtime.InteropServices.UCOMIBindCtx ppbc);

        /// <summary>
        /// Создаётся новый экземпляр класса ChartDesigner.
        ///  <para>
        /// Здесь добавляется новый дизайнер среды, который будет выполнять ссылку 
        /// по событию правой кнопки мыши, при работе в VisualStudio
        /// </para>
        /// </summary>
        public ChartDesigner()
		{    
            // The handler runs inside the IDE process whenever the command is chosen.
            verbs.Add(new DesignerVerb("Help...", new EventHandler(this.OnVerb)));
		}

        /// <summary>
        /// Здесь определяется массив Verbs, содержащий команду вызова справки.
        /// </summary>
        public override DesignerVerbCollection Verbs
        {
            get
            {
                return verbs;
            }
        }

        /// <summary>
        /// Ищет файл справки через запущенные экземпляры IDE 
        /// с открытыми решениями и, если он найден, открывает его.
        /// </summary>
        protected void OnVerb(object sender, EventArgs e) 
        { 
            // Only IDEs that have a solution open are collected, because the help file is looked
            // for relative to project paths.
            List<_DTE> IDEs = GetIDEInstances(true);
            string location = this.FindHelpFile(IDEs, "ChartHelp.chm");
            // If no file is found, nothing is shown and the user gets no message.
            if (location != null)
            {
                // A new parentless Control serves only as the owner window that Help.ShowHelp
                // requires.
                Help.ShowHelp(new Control(), location);
            }
        }

        /// <summary>
        /// В методе реализован получение указателя контекста 
        /// анализ имен RunningObjects
        /// </summary>
        public static Hashtable GetRunningObjectTable()
        {
            // Maps the display name of every moniker in the running object table to its live
            // object. A duplicate display name overwrites the earlier entry.
            Hashtable hashtable = new Hashtable();

            int pceltFetched;
            UCOMIRunningObjectTable pprot;
            UCOMIEnumMoniker ppenumMoniker;
            // Next fills this one-element array with one moniker per call.
            UCOMIMoniker[] rgelt = new UCOMIMoniker[1];
            ChartDesigner.GetRunningObjectTable(0, out pprot);
            pprot.EnumRunning(out ppenumMoniker);
            ppenumMoniker.Reset();
            // Next returns 0 (S_OK) only while a moniker was fetched, so the loop ends when the
            // enumeration is exhausted.
            while (ppenumMoniker.Next(1, rgelt, out pceltFetched) == 0)
            {
                UCOMIBindCtx ppbc;
                // A new bind context is created for each moniker to get its display name.
                CreateBindCtx(0, out ppbc);
                string ppszDisplayName;
                rgelt[0].GetDisplayName(ppbc, null, out ppszDisplayName);
                Object ppunkObject;
                pprot.GetObject(rgelt[0], out ppunkObject);
                hashtable[ppszDisplayName] = ppunkObject;
            }
            return hashtable;
        }

        /// <summary>
        /// В цикле while перебираются элементы таблицы запущенных объектов.
        /// если была запущена программа разработки IDE (DTE — Development Tools Environment.),
        /// то метод возвращает список найденных IDE.
        /// </summary>
        /// <param name="openSolutionsOnly">Учитывать только IDE с открытым решением.</param>
        public static List<_DTE> GetIDEInstances(bool openSolutionsOnly)
        {
            // Visual Studio registers its automation object in the running object table under a
            // display name that starts with "!VisualStudio.DTE".
            List<_DTE> ides = new List<_DTE>();
            System.Collections.Hashtable runningObjects = ChartDesigner.GetRunningObjectTable();
            System.Collections.IDictionaryEnumerator rotEnumerator = runningObjects.GetEnumerator();
            while (rotEnumerator.MoveNext())
            {
                string candidateName = (string)rotEnumerator.Key;
                if (candidateName.StartsWith("!VisualStudio.DTE"))
                {
                    // A matching entry may hold an object that is not a _DTE; the "as" cast
                    // returns null for those and they are skipped.
                    _DTE ide = rotEnumerator.Value as _DTE;
                    if (ide != null)
                    {
                        // When openSolutionsOnly is false, every IDE is added.
                        if (openSolutionsOnly)
                        {
                            // Reading Solution can throw if that IDE is busy or shutting down;
                            // such IDEs are skipped.
                            try
                            {
                                var fullName = ide.Solution.FullName;
                                // FullName is the empty string when no solution is loaded.
                                if (fullName != string.Empty)
                                {
                                    ides.Add(ide);
                                }
                            }
                            // Если исключить не возможно, то пусть будет.
                            catch { }
                        }
                        else
                            ides.Add(ide);
                    }
                }
            }
            return ides;
        }

        /// <summary>
        /// Попробовать найти через каждую ide нужный файл.
        /// </summary>
        /// <param name="IDEs">Список запущенных IDE.</param>
        /// <param name="helpFile">Имя файла справки.</param>
        private string FindHelpFile(List<_DTE> IDEs, string helpFile)
        {
            // Returns the first match; IDEs are searched in the order they were found in the
            // table.
            for (int i = 0; i < IDEs.Count; ++i)
            {
                Solution sol = IDEs[i].Solution;
                // The EnvDTE Projects collection is 1-based, so p runs from 1 to Count inclusive.
                for (int p = 1; p <= sol.Projects.Count; ++p)
                {
                    Project pr = sol.Projects.Item(p);
                    // A solution folder or an unloaded project has no path and is skipped.
                    if (pr.FullName == string.Empty)
                        continue;
                    string dirPath = Path.GetDirectoryName(pr.FullName);
                    // The file is looked for one folder above each project's folder. For example,
                    // C:\Sln\Proj\Proj.csproj gives C:\Sln\Proj\..\ChartHelp.chm.
                    string fileLoc = dirPath + "\\..\\" + helpFile;
                    if (File.Exists(fileLoc))
                    {
                        return fileLoc;
                    }
                }
            }
            return null;
        }
    }
}
