#!/bin/sh
# Stand-in for the update server: serves one folder (the output folder of Admin > Publish update,
# holding update.json and the installer) over HTTP on 127.0.0.1, python3's http.server doing the
# serving. Point update_url in the settings file at http://127.0.0.1:<port>/update.json.
# Usage: stubs/update-server/serve.sh <folder> [port, 8765 if left out]
exec python3 -m http.server "${2:-8765}" --bind 127.0.0.1 --directory "${1:?the folder to serve}"
