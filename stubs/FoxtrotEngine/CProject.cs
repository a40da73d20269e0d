// Stand-in for the bot engine's project (FOXProject.CProject/CVariable), which is not in the repo.
// It opens a botflow as RPA Central sends it (the base64 GZip "Botflow" part) and holds its input
// and output variables, read through NorroVex's CBotflowAPI; it runs no steps.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using NorroVex;

namespace FOXProject
{
    public class CVariable
    {
        private readonly CVar mobjVar;

        internal CVariable(CVar objVar)
        {
            mobjVar = objVar;
        }

        public string Name => mobjVar.Name;
        public CVar.genmVariableDataType DataType => mobjVar.DataType;
        public CVar.genmCulture Culture => mobjVar.Culture;
        public string Description => mobjVar.Description;
        public bool InputVariable => mobjVar.InputVariable;
        public bool InputVarRequired => mobjVar.InputVarRequired;
        public bool OutputVariable => mobjVar.OutputVariable;
        public bool OutputVarRequired => mobjVar.OutputVarRequired;

        /// <summary>The stand-in keeps values plain, so the encoded and plain forms are the same.</summary>
        public object Value(bool bEncoded = false) => mobjVar.Value();

        internal void SetValue(object objValue) => mobjVar.SetValue(objValue);
    }

    public class CVariables : IEnumerable<CVariable>
    {
        private readonly List<CVariable> mlstVariables = new List<CVariable>();

        internal void Add(CVariable objVariable) => mlstVariables.Add(objVariable);

        internal void Clear() => mlstVariables.Clear();

        public int Count => mlstVariables.Count;

        public bool VariableExists(string strName) => Variable(strName) != null;

        public CVariable Variable(string strName) =>
            mlstVariables.FirstOrDefault(v => string.Equals(v.Name, strName, StringComparison.OrdinalIgnoreCase));

        public void SetVariableValue(string strName, object objValue, bool blnFromRPACentral)
        {
            Variable(strName)?.SetValue(objValue);
        }

        public IEnumerator<CVariable> GetEnumerator() => mlstVariables.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class CProject
    {
        public CVariables Variables { get; } = new CVariables();

        public bool IsProjectOpen { get; private set; }

        /// <summary>
        /// Opens a botflow from its compressed "Botflow" text; false (and closed) when it can't be read.
        /// </summary>
        public bool OpenBotflow(string strBotflowCompressed)
        {
            CloseProject();
            if (string.IsNullOrWhiteSpace(strBotflowCompressed))
            {
                return false;
            }
            var strFile = new JObject { ["Botflow"] = strBotflowCompressed }.ToString();
            List<CVar> lstVars;
            using (var objApi = new CBotflowAPI())
            {
                lstVars = objApi.GetInputAndOutputVariableList(strFile);
            }
            if (lstVars == null)
            {
                return false;
            }
            foreach (var objVar in lstVars)
            {
                Variables.Add(new CVariable(objVar));
            }
            IsProjectOpen = true;
            return true;
        }

        public void CloseProject()
        {
            Variables.Clear();
            IsProjectOpen = false;
        }
    }
}
