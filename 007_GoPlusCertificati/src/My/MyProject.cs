namespace GoPlusCertificati.My
{
    // The My.MyProject module that Visual Basic generates by itself: My.MyProject.Computer (the registry is read through it).
    internal static class MyProject
    {
        private static readonly MyComputer m_Computer = new MyComputer();

        internal static MyComputer Computer
        {
            get { return m_Computer; }
        }
    }
}
