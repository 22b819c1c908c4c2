<?xml version="1.0" encoding="utf-8"?>
<!-- Sample as-built template in the stand-in's own plain map document form (see stubs/ArcObjects/Carto.vb, MapDocument). -->
<PageLayout units="esriInches" orientation="2" width="17" height="11">
  <MapFrame name="Layers" xmin="0.5" ymin="2" xmax="16.5" ymax="10.5" background="White" border="Black" />
  <MapSurround name="Scale Bar" xmin="12" ymin="0.5" xmax="16" ymax="1" />
  <Text name="task_name" x="0.5" y="1.5" text="Task Name" />
  <Text name="task_number" x="4.5" y="1.5" text="Task Number" />
  <Text name="sequential_file_number" x="8.5" y="1.5" text="File Number" />
  <Text name="current_scale" x="12" y="1.5" text="1:" />
</PageLayout>
