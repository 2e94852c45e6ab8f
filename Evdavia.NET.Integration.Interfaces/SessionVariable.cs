namespace Evdavia.NET.Integration.Interfaces
{
	/// <summary>A named value of the session, handed from the host to the licensor and the engine.</summary>
	public interface ISessionVariable
	{
		string Name { get; }
		string Value { get; }
	}

	public class SessionVariable : ISessionVariable
	{
		public SessionVariable(string name, string value) : this(name, value, false) { }

		public SessionVariable(string name, string value, bool visibleAsSystemVariable)
		{
			Name = name;
			Value = value;
			VisibleAsSystemVariable = visibleAsSystemVariable;
		}

		public string Name { get; }
		public string Value { get; }
		/// <summary>Passed to the engine as a public system variable rather than a private one.</summary>
		public bool VisibleAsSystemVariable { get; }
	}
}
