// Part of the ODA File Converter stand-in: DWG -> DXF with LibreDWG (npm @mlightcad/libredwg-web).
// usage: node dwg2dxf.mjs input.dwg output.dxf
import { readFileSync, writeFileSync } from "fs";
import { LibreDwg, Dwg_File_Type } from "@mlightcad/libredwg-web";

const [, , input, output] = process.argv;
const lib = await LibreDwg.create();
const dwg = readFileSync(input);
const dxf = lib.dwg_write_dxf(dwg);
if (!dxf) {
  console.error(`cannot convert ${input}`);
  process.exit(1);
}
// LibreDWG's DXF writer gives every layer a negative colour (group 62), i.e. "off":
// set each layer's sign from the on/off flag LibreDWG reads from the DWG itself.
const data = lib.dwg_read_data(dwg, Dwg_File_Type.DWG);
const off = new Map(lib.convert(data).tables.LAYER.entries.map((l) => [l.name, l.off]));
lib.dwg_free(data);
const lines = Buffer.from(dxf).toString("latin1").split("\n");
let layer = null;
for (let i = 0; i + 1 < lines.length; i += 2) {
  const code = lines[i].trim();
  const value = lines[i + 1].trim();
  if (code === "0") layer = value === "LAYER" ? "" : null;
  else if (layer !== null && code === "2") layer = value;
  else if (layer !== null && code === "62" && off.has(layer))
    lines[i + 1] = lines[i + 1].replace(/-?\d+/, (n) => String(Math.abs(+n) * (off.get(layer) ? -1 : 1)));
}
writeFileSync(output, Buffer.from(lines.join("\n"), "latin1"));
