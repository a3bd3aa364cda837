namespace Communicator.Resources
{
    // The localized strings of the pages and the tray icon: Models.Visualizer.resx and its kin.
}
