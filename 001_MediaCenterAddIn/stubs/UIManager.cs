// Stand-in for the CCU_UIMgr COM server, which is not to be had here: it prints each value it is given.
namespace CCU_UIMgr
{
    using System;

    public class CCCU_UIManagerClass
    {
        private string m_name;

        public void Init(string name)
        {
            m_name = name;
            Console.WriteLine("CCU_UIMgr Init " + name);
        }

        public void SetData(string name, string value)
        {
            Console.WriteLine("CCU_UIMgr " + m_name + ": " + name + " = " + value);
        }
    }
}
