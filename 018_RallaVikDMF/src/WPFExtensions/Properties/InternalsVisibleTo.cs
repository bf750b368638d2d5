// The explorer (015, LorneLorExplorer) shows the backstage buttons of the internal Ribbon.ViewModel.BackstageModel.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("LorneLorExplorer")]
