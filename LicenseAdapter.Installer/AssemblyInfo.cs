// The connection test (ConnectionTest) sends ActivationMessageCodes.State values, which are internal here.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ConnectionTest")]
