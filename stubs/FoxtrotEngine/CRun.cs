// Stand-in for the bot engine's run of a botflow (FOXSession.CRun), which is not in the repo. A run
// takes one data set record into the open project: each field sets the variable of the same name.
using System.Collections.Generic;
using FOXProject;

namespace FOXSession
{
    public class CRun
    {
        private readonly CProject mobjProject;

        public CRun(CProject objProject)
        {
            mobjProject = objProject;
        }

        /// <summary>Runs the open botflow on a record's fields; false when no botflow is open.</summary>
        public bool RunRecord(IDictionary<string, object> dctFieldValues)
        {
            if (mobjProject == null || !mobjProject.IsProjectOpen)
            {
                return false;
            }
            if (dctFieldValues != null)
            {
                foreach (var objField in dctFieldValues)
                {
                    mobjProject.Variables.SetVariableValue(objField.Key, objField.Value, false);
                }
            }
            return true;
        }
    }
}
