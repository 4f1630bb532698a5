// The connection test (004) sends ActivationMessageCodes.State values, which are internal here.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ConnectionTest")]
