using dataBase;
using System;

namespace cfdiEltavoCancelacion.Clases
{
    public class DataAccess
    {
        dataBase.dataBase db = new dataBase.dataBase();
        private string _strErrorMessage = System.String.Empty;

        public System.String ErrorMessage
        {
            get { return _strErrorMessage; }
            set { _strErrorMessage = value; }
        }


    }
}
