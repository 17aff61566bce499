// The OleDb stand-in (stubs/OleDb) is compiled into App.dll; these aliases make the C# pages' OleDb
// names reach it rather than the System.Data types of the same names.
extern alias App;
global using OleDbCommand = App::System.Data.OleDb.OleDbCommand;
global using OleDbDataReader = App::System.Data.OleDb.OleDbDataReader;
