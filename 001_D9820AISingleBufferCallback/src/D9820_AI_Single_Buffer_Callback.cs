	/*
	 * Declares a delegate type for methods that take no arguments and return nothing.
	 */
	#region CallbackDelegate
public delegate void CallbackDelegate();
	#endregion
