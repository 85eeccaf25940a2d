// Part of the ODA File Converter stand-in: DWG -> DXF with LibreDWG (npm @mlightcad/libredwg-web).
// usage: node dwg2dxf.mjs input.dwg output.dxf
import { readFileSync, writeFileSync } from "fs";
import { LibreDwg } from "@mlightcad/libredwg-web";

const [, , input, output] = process.argv;
const lib = await LibreDwg.create();
const dxf = lib.dwg_write_dxf(readFileSync(input));
if (!dxf) {
  console.error(`cannot convert ${input}`);
  process.exit(1);
}
writeFileSync(output, dxf);
