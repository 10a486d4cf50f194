using System.Reflection;
using Microsoft.VisualBasic.CompilerServices;

namespace VelteFen
{
    // The other half of CSFPPT2013: the object lookup and the compare rules are BrameTo's Office 2016
    // ones (CSFPPT2016), called with this scorer's state. Both classes keep that state in fields of
    // the same names (_pt, _StrScore, num, objIndex, objType, objData, propertyName, _Log, ...).
    public partial class CSFPPT2013
    {
        private BrameTo.CSFPPT2016 _ppt2016;

        // Hands the current presentations, answer record and log to the Office 2016 scorer.
        private BrameTo.CSFPPT2016 ppt2016()
        {
            if (_ppt2016 == null) _ppt2016 = new BrameTo.CSFPPT2016();
            const BindingFlags all = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
            foreach (FieldInfo f in typeof(CSFPPT2013).GetFields(all))
            {
                FieldInfo to = typeof(BrameTo.CSFPPT2016).GetField(f.Name, all);
                if (to != null && to.FieldType == f.FieldType) to.SetValue(_ppt2016, f.GetValue(this));
            }
            return _ppt2016;
        }

        public object getObject(int sType) { return ppt2016().getObject(sType); }

        public string getPropertyName(string src) { return ppt2016().getPropertyName(src); }

        public bool Compare1(object o1, object o2) { return ppt2016().Compare1(o1, o2); }

        public bool Compare2(object o1, object o2, double diss) { return ppt2016().Compare2(o1, o2, diss); }

        public bool Compare3(object o2) { return ppt2016().Compare3(o2); }

        public bool Compare4(string sFile, string jpg) { return ppt2016().Compare4(sFile, jpg); }

        public bool Compare5(string sFile) { return ppt2016().Compare5(sFile); }

        public bool Compare6(object o1, object o2) { return ppt2016().Compare6(o1, o2); }

        public bool Compare7(string pathSrc, string pathTag) { return ppt2016().Compare7(pathSrc, pathTag); }

        public bool Compare9(string pathSrc, string pathTag) { return ppt2016().Compare9(pathSrc, pathTag); }

        // execScore hands the presentation index as text.
        public bool Compare11(string sType, string count) { return ppt2016().Compare11(Conversions.ToInteger(sType), count); }

        public bool Compare13() { return ppt2016().Compare13(); }

        public bool Compare14() { return ppt2016().Compare14(); }

        public object fnRenScorePoint(object strScorePoint, object strExamLibNo) { return ppt2016().fnRenScorePoint(strScorePoint, strExamLibNo); }

        public void Close() { ppt2016().Close(); }
    }
}
