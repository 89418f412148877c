' Stand-in for the luxe_png image assembly: blank placeholders of the two images that Views/EditPropertyOpt.xaml names.
